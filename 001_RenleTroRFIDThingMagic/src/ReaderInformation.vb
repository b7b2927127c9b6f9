''' <summary>
''' What the reader's version command reports.
''' </summary>
Public Class ReaderInformation
    Public Property BootloaderVersion As String
    Public Property HardwareVersion As UInt32
    Public Property ApplicationFWDate As Date
    Public Property ApplicationFWVersion As UInt32
    Public Property SupportedProtocols As UInt32

    ''' <summary>
    ''' The firmware version as four two-digit groups, e.g. &H01090002 gives "01.09.00.02".
    ''' </summary>
    Public Function GetApplicationFWVersion() As String
        Return ApplicationFWVersion.ToString("X8").Insert(6, ".").Insert(4, ".").Insert(2, ".")
    End Function
End Class
