Public Enum Antennas As Byte
    Antenna1 = 1
    Antenna2 = 2
    Antenna3 = 3
    Antenna4 = 4
End Enum

''' <summary>
''' One transmit/receive port pair of the reader's search list.
''' </summary>
Public Class LogicalAntenna
    Public Property TxAntenna As Byte
    Public Property RxAntenna As Byte

    Public Sub New(ByVal Tx As Antennas, ByVal Rx As Antennas)
        TxAntenna = Tx
        RxAntenna = Rx
    End Sub
End Class
