''' <summary>
''' One frame of the reader module's serial protocol: start byte &HFF, payload length, opcode,
''' [status, replies only], payload, CRC-16 (CCITT polynomial &H1021, start &HFFFF) over all bytes
''' from the length on, high byte first.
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

    Public Shared Function CalcCRC(ByVal Data() As Byte, ByVal Offset As Integer, ByVal Count As Integer) As UInt16
        Dim Crc As Integer = &HFFFF
        For I As Integer = Offset To Offset + Count - 1
            Crc = Crc Xor (CInt(Data(I)) << 8)
            For Bit As Integer = 1 To 8
                Crc = If((Crc And &H8000) <> 0, (Crc << 1) Xor &H1021, Crc << 1) And &HFFFF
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
