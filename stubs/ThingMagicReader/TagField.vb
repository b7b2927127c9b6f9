' Stands in for the tags in the reader module's antenna field: the lines of a text file, read at
' each search, written back after a write, kill or lock.

''' <summary>
''' One Gen2 tag: its memory banks as words, its passwords and its lock bits.
''' </summary>
Public Class FieldTag
    Public EPC As UInt16()
    Public TID As UInt16()
    Public User As UInt16()
    Public KillPassword As UInt32
    Public AccessPassword As UInt32
    ' Gen2 lock bits: a (password-write, permalock) pair for kill password, access password, EPC, TID
    ' and user memory, from bit 9 down.
    Public Lock As UInt16

    Public ReadOnly Property PC As UInt16
        Get
            Return RenleTro.RFID.EPCglobal.MakePCWord(EPC.Length, User.Length > 0, 0)
        End Get
    End Property

    ''' <summary>The Gen2 CRC-16 of PC and EPC (the CCITT CRC, inverted).</summary>
    Public ReadOnly Property CRC As UInt16
        Get
            Dim Bytes As New ByteWriter()
            Bytes.WriteU16(PC)
            Bytes.WriteU16Array(EPC)
            Dim Reg As Integer = &HFFFF
            For Each B As Byte In Bytes.ToArray()
                Reg = Reg Xor (CInt(B) << 8)
                For Bit As Integer = 1 To 8
                    Reg = If((Reg And &H8000) <> 0, (Reg << 1) Xor &H1021, Reg << 1) And &HFFFF
                Next
            Next
            Return CUShort(Reg Xor &HFFFF)
        End Get
    End Property

    ''' <summary>The words of a bank as the tag holds them (EPC bank: CRC, PC, EPC).</summary>
    Public Function Bank(ByVal Which As MemoryBank) As UInt16()
        Select Case Which
            Case MemoryBank.Reserved
                Return New UInt16() {CUShort(KillPassword >> 16), CUShort(KillPassword And &HFFFF), CUShort(AccessPassword >> 16), CUShort(AccessPassword And &HFFFF)}
            Case MemoryBank.EPC
                Return New UInt16() {CRC, PC}.Concat(EPC).ToArray()
            Case MemoryBank.TID
                Return TID
            Case Else
                Return User
        End Select
    End Function

    ''' <summary>Writes words into a bank; the TID is read-only. False when they do not fit.</summary>
    Public Function WriteBank(ByVal Which As MemoryBank, ByVal WordPtr As Integer, ByVal Data() As UInt16) As Boolean
        Dim Words() As UInt16 = Bank(Which)
        If Which = MemoryBank.TID OrElse WordPtr + Data.Length > Words.Length Then Return False
        Array.Copy(Data, 0, Words, WordPtr, Data.Length)
        Select Case Which
            Case MemoryBank.Reserved
                KillPassword = CUInt(Words(0)) << 16 Or Words(1)
                AccessPassword = CUInt(Words(2)) << 16 Or Words(3)
            Case MemoryBank.EPC
                EPC = Words.Skip(2).ToArray()
        End Select
        Return True
    End Function

    ''' <summary>True when the bank's write needs the access password (password-write lock bit).</summary>
    Public Function IsLocked(ByVal Which As MemoryBank) As Boolean
        Dim Bit As Integer = If(Which = MemoryBank.Reserved, 9, 7 - 2 * CInt(Which))
        Return ((Lock >> Bit) And 1) = 1
    End Function

    Public Shared Function ToBytes(ByVal Words() As UInt16) As Byte()
        Dim Bytes As New ByteWriter()
        Bytes.WriteU16Array(Words)
        Return Bytes.ToArray()
    End Function
End Class

Public NotInheritable Class TagField
    Private Sub New()
    End Sub

    Public Shared Function Load(ByVal FileName As String) As List(Of FieldTag)
        Dim Tags As New List(Of FieldTag)
        For Each Line As String In IO.File.ReadAllLines(FileName)
            Dim Cols() As String = Line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If Cols.Length < 5 OrElse Cols(0).StartsWith("#") Then Continue For
            Tags.Add(New FieldTag With {.EPC = Words(Cols(0)), .TID = Words(Cols(1)), .User = Words(Cols(2)),
                .KillPassword = Convert.ToUInt32(Cols(3), 16), .AccessPassword = Convert.ToUInt32(Cols(4), 16),
                .Lock = If(Cols.Length > 5, Convert.ToUInt16(Cols(5), 16), 0US)})
        Next
        Return Tags
    End Function

    Public Shared Sub Save(ByVal FileName As String, ByVal Tags As List(Of FieldTag))
        Dim Lines As New List(Of String)(IO.File.ReadAllLines(FileName).Where(Function(L) L.TrimStart().StartsWith("#")))
        For Each Tag As FieldTag In Tags
            Lines.Add(String.Join(" ", Hex(Tag.EPC), Hex(Tag.TID), Hex(Tag.User), Tag.KillPassword.ToString("X8"),
                Tag.AccessPassword.ToString("X8"), Tag.Lock.ToString("X4")))
        Next
        IO.File.WriteAllLines(FileName, Lines)
    End Sub

    Private Shared Function Words(ByVal HexText As String) As UInt16()
        Return Enumerable.Range(0, HexText.Length \ 4).Select(Function(I) Convert.ToUInt16(HexText.Substring(I * 4, 4), 16)).ToArray()
    End Function

    Private Shared Function Hex(ByVal Values() As UInt16) As String
        Return String.Concat(Values.Select(Function(W) W.ToString("X4")))
    End Function
End Class
