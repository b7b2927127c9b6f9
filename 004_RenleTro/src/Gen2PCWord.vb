Namespace RFID.EPCglobal

    ''' <summary>
    ''' The Gen2 Protocol-Control word (EPC Class-1 Gen-2 air interface): bits 15..11 the EPC length in
    ''' words, bit 10 the user-memory indicator, bit 9 the extended-PC indicator, bits 8..0 the numbering
    ''' system identifier (0 for an EPCglobal code).
    ''' </summary>
    Public Module Gen2PCWord

        Public Function MakePCWord(ByVal EpcWordCount As Integer, ByVal HasUserMemory As Boolean, ByVal NumberingSystem As Integer) As UInt16
            Return CUShort(((EpcWordCount And &H1F) << 11) Or If(HasUserMemory, &H400, 0) Or (NumberingSystem And &H1FF))
        End Function

        Public Function PCWordLength(ByVal PC As UInt16) As Integer
            Return PC >> 11
        End Function

        ''' <summary>
        ''' The EPC as hex digits, upper case: as many of the words as the PC word's length names.
        ''' </summary>
        Public Function EpcToHexStr(ByVal PC As UInt16, ByVal EPC() As UInt16) As String
            Dim Text As New System.Text.StringBuilder
            For I As Integer = 0 To Math.Min(PCWordLength(PC), EPC.Length) - 1
                Text.Append(EPC(I).ToString("X4"))
            Next
            Return Text.ToString()
        End Function

    End Module

End Namespace
