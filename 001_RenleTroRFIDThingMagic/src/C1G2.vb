Namespace C1G2

    ''' <summary>
    ''' The four memory banks of a Class-1 Gen-2 tag.
    ''' </summary>
    Public Enum MemoryBank As Byte
        Reserved = 0
        EPC = 1
        TID = 2
        User = 3
    End Enum

    ''' <summary>
    ''' Which tag memory a select filter compares its mask with.
    ''' </summary>
    Public Enum SelectOption As Byte
        None = 0
        EPC = 1
        TID = 2
        UserMemory = 3
        EPCAddressed = 4
    End Enum

    ''' <summary>
    ''' A Gen2 select: the tags whose bits at BitPointer of the chosen memory equal the first BitLength
    ''' bits of Mask. With SelectOption.EPC the bits are compared from the start of the EPC.
    ''' </summary>
    Public Class SelectFilter
        Public Property SelectOptions As SelectOption = SelectOption.None
        Public Property BitPointer As UInt32
        Public Property BitLength As Byte
        Public Property Mask As Byte()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Options As SelectOption, ByVal BitPointer As UInt32, ByVal BitLength As Byte, ByVal Mask() As Byte)
            SelectOptions = Options
            Me.BitPointer = BitPointer
            Me.BitLength = BitLength
            Me.Mask = Mask
        End Sub

        Public ReadOnly Property BitFieldSet As Boolean
            Get
                Return SelectOptions <> SelectOption.None AndAlso BitLength > 0 AndAlso Mask IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' The filter as the command sends it: [bit pointer (32 bits), unless EPC] bit length, mask bytes.
        ''' </summary>
        Public Function GetBytes() As Byte()
            Dim Bytes As New ByteWriter(BigEndianMode)
            If SelectOptions <> SelectOption.EPC Then Bytes.WriteDWord(BitPointer)
            Bytes.WriteByte(BitLength)
            Bytes.WriteBArray(ArrayEx.GetSubset(Mask, 0, (BitLength + 7) \ 8))
            Return Bytes.ToArray()
        End Function
    End Class

    ''' <summary>
    ''' One tag as a search reports it.
    ''' </summary>
    Public Class RFIDTag
        Public Property ReadCount As Byte
        Public Property RSSI As SByte
        Public Property Antenna As Byte
        Public Property TimeStamp As UInt32
        Public Property Phase As UInt16
        Public Property ProtocolID As Byte
        ''' <summary>Length in bits of TagData, the words an embedded read returned.</summary>
        Public Property TagDataLength As UInt16
        Public Property TagData As UInt16()
        ''' <summary>The EPC as hex digits.</summary>
        Public Property EPCData As String
        Public Property EPCCRC As UInt16

        ''' <summary>
        ''' The TID as hex digits: the words of the embedded read (the TID bank in a TID search).
        ''' </summary>
        Public ReadOnly Property EPCTID As String
            Get
                If TagData Is Nothing Then Return ""
                Return String.Concat(TagData.Select(Function(W) W.ToString("X4")))
            End Get
        End Property
    End Class

End Namespace
