''' <summary>
''' One frame of the reader module's serial protocol: start byte &HFF, payload length, opcode,
''' [status, replies only], payload, CRC-16 (polynomial &H1021, start &HFFFF, see CalcCRC) over all
''' bytes from the length on, high byte first.
''' </summary>
Public MustInherit Class MercuryFrame
    Public Const SOH As Byte = &HFF

    Public Property Opcode As Byte
    Public Property Payload As Byte() = New Byte() {}

    ' The bytes between opcode and payload: none in a command, the status in a reply.
    Protected MustOverride Sub WriteHeader(ByVal Bytes As ByteWriter)

    Public Function ToBytes() As Byte()
        Dim Bytes As New ByteWriter(BigEndianMode)
        Bytes.WriteByte(SOH)
        Bytes.WriteByte(CByte(Payload.Length))
        Bytes.WriteByte(Opcode)
        WriteHeader(Bytes)
        Bytes.WriteBArray(Payload)
        Dim Frame() As Byte = Bytes.ToArray()
        Bytes.WriteU16(CalcCRC(Frame, 1, Frame.Length - 1))
        Return Bytes.ToArray()
    End Function

    ''' <summary>
    ''' The module's CRC: the bits of the data, high bit first, shifted into a register that starts at
    ''' &HFFFF and takes the polynomial &H1021 whenever a set bit leaves it. The module's version
    ''' command checks it: FF 00 03 1D 0C.
    ''' </summary>
    Public Shared Function CalcCRC(ByVal Data() As Byte, ByVal Offset As Integer, ByVal Count As Integer) As UInt16
        Dim Crc As Integer = &HFFFF
        For I As Integer = Offset To Offset + Count - 1
            For Bit As Integer = 7 To 0 Step -1
                Dim Carry As Boolean = (Crc And &H8000) <> 0
                Crc = ((Crc << 1) Or ((Data(I) >> Bit) And 1)) And &HFFFF
                If Carry Then Crc = Crc Xor &H1021
            Next
        Next
        Return CUShort(Crc)
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0} {1}", CType(Opcode, MercuryCmds), BitConverter.ToString(Payload))
    End Function
End Class

''' <summary>
''' A command from the host to the reader.
''' </summary>
Public Class MercuryCmdFrame
    Inherits MercuryFrame

    Public Sub New(ByVal Cmd As MercuryCmds)
        Opcode = Cmd
    End Sub

    Protected Overrides Sub WriteHeader(ByVal Bytes As ByteWriter)
    End Sub
End Class

''' <summary>
''' The reader's reply to a command: the command's opcode, a status and a payload.
''' </summary>
Public Class MercuryRspFrame
    Inherits MercuryFrame

    Public Property Status As UInt16

    Public Sub New(ByVal Opcode As Byte, ByVal Status As UInt16, ByVal Payload() As Byte)
        Me.Opcode = Opcode
        Me.Status = Status
        Me.Payload = Payload
    End Sub

    Protected Overrides Sub WriteHeader(ByVal Bytes As ByteWriter)
        Bytes.WriteU16(Status)
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("{0} status {1:X4}", MyBase.ToString(), Status)
    End Function
End Class
