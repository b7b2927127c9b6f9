Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' An EPC binary encoding of the EPCglobal Tag Data Standard, with its two URI forms.
    ''' </summary>
    <Serializable>
    Public MustInherit Class EPCEncoding

        ''' <summary>The pure identity URI (urn:epc:id:...).</summary>
        Public MustOverride Function ToEpcUriString() As String

        ''' <summary>The tag URI (urn:epc:tag:...), which also carries the filter value.</summary>
        Public MustOverride Function ToEpcTagString() As String

        ''' <summary>The binary encoding, most significant bit first.</summary>
        Public MustOverride Function GetBytes() As Byte()

    End Class

    ''' <summary>
    ''' SGTIN-96: header 0x30 (8 bits), filter (3), partition (3), company prefix and item reference
    ''' (44 together, split by the partition table), serial (38).
    ''' </summary>
    <Serializable>
    Public Class SGTIN96
        Inherits EPCEncoding

        Public Const Header As Byte = &H30

        ''' <summary>Company prefix bits by partition; the prefix has 12 - partition digits, the item reference 1 + partition.</summary>
        Private Shared ReadOnly CompanyPrefixBits() As Integer = {40, 37, 34, 30, 27, 24, 20}

        Public ReadOnly Filter As Integer
        Public ReadOnly CompanyPrefix As String
        Public ReadOnly ItemRef As String
        Public ReadOnly Serial As ULong

        Public Sub New(Filter As Integer, CompanyPrefix As String, ItemRef As String, Serial As ULong)
            If Filter < 0 OrElse Filter > 7 Then Throw New ArgumentException("Filter must be 0 to 7.", NameOf(Filter))
            If Not GS1.Conversion.IsDigits(CompanyPrefix) OrElse CompanyPrefix.Length < 6 OrElse CompanyPrefix.Length > 12 Then
                Throw New ArgumentException("Company prefix must be 6 to 12 digits.", NameOf(CompanyPrefix))
            End If
            If Not GS1.Conversion.IsDigits(ItemRef) OrElse CompanyPrefix.Length + ItemRef.Length <> 13 Then
                Throw New ArgumentException("Item reference must fill the company prefix to 13 digits.", NameOf(ItemRef))
            End If
            If Serial >= (1UL << 38) Then Throw New ArgumentException("Serial must fit in 38 bits.", NameOf(Serial))
            Me.Filter = Filter
            Me.CompanyPrefix = CompanyPrefix
            Me.ItemRef = ItemRef
            Me.Serial = Serial
        End Sub

        Public ReadOnly Property Partition As Integer
            Get
                Return 12 - CompanyPrefix.Length
            End Get
        End Property

        ''' <summary>
        ''' Decodes 12 bytes; Nothing for another header, partition 7, or a field wider than its digits.
        ''' </summary>
        Public Shared Function FromBytes(Bytes() As Byte) As SGTIN96
            If Bytes Is Nothing OrElse Bytes.Length <> 12 OrElse Bytes(0) <> Header Then Return Nothing
            Dim part = CInt(GetBits(Bytes, 11, 3))
            If part > 6 Then Return Nothing
            Dim cpBits = CompanyPrefixBits(part), cpDigits = 12 - part
            Dim cp = GetBits(Bytes, 14, cpBits), ir = GetBits(Bytes, 14 + cpBits, 44 - cpBits)
            If cp >= CULng(10 ^ cpDigits) OrElse ir >= CULng(10 ^ (13 - cpDigits)) Then Return Nothing
            Return New SGTIN96(CInt(GetBits(Bytes, 8, 3)), cp.ToString().PadLeft(cpDigits, "0"c),
                               ir.ToString().PadLeft(13 - cpDigits, "0"c), GetBits(Bytes, 58, 38))
        End Function

        Public Overrides Function GetBytes() As Byte()
            Dim b(11) As Byte
            Dim cpBits = CompanyPrefixBits(Partition)
            SetBits(b, 0, 8, Header)
            SetBits(b, 8, 3, CULng(Filter))
            SetBits(b, 11, 3, CULng(Partition))
            SetBits(b, 14, cpBits, ULong.Parse(CompanyPrefix))
            SetBits(b, 14 + cpBits, 44 - cpBits, ULong.Parse(ItemRef))
            SetBits(b, 58, 38, Serial)
            Return b
        End Function

        Public Overrides Function ToEpcUriString() As String
            Return String.Format("urn:epc:id:sgtin:{0}.{1}.{2}", CompanyPrefix, ItemRef, Serial)
        End Function

        Public Overrides Function ToEpcTagString() As String
            Return String.Format("urn:epc:tag:sgtin-96:{0}.{1}.{2}.{3}", Filter, CompanyPrefix, ItemRef, Serial)
        End Function

        Private Shared Function GetBits(Bytes() As Byte, Start As Integer, Count As Integer) As ULong
            Dim v As ULong = 0
            For i = Start To Start + Count - 1
                v = (v << 1) Or CULng((Bytes(i \ 8) >> (7 - i Mod 8)) And 1)
            Next
            Return v
        End Function

        Private Shared Sub SetBits(Bytes() As Byte, Start As Integer, Count As Integer, Value As ULong)
            For i = Start + Count - 1 To Start Step -1
                If (Value And 1UL) <> 0 Then Bytes(i \ 8) = Bytes(i \ 8) Or CByte(1 << (7 - i Mod 8))
                Value >>= 1
            Next
        End Sub

    End Class

    Public NotInheritable Class SerializationHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads an EPC from 24 hex digits, a tag URI (urn:epc:tag:sgtin-96:F.CP.IR.S) or a pure identity
        ''' URI (urn:epc:id:sgtin:CP.IR.S, taken with filter 0). False, and Tag Nothing, for any other text.
        ''' </summary>
        Public Shared Function CreateTag(Text As String, ByRef Tag As EPCEncoding) As Boolean
            Const TagUri = "urn:epc:tag:sgtin-96:", IdUri = "urn:epc:id:sgtin:"
            Tag = Nothing
            If Text Is Nothing Then Return False
            Text = Text.Trim()
            Try
                If Text.Length = 24 AndAlso Text.All(AddressOf Uri.IsHexDigit) Then
                    Tag = SGTIN96.FromBytes(Enumerable.Range(0, 12).Select(Function(i) Convert.ToByte(Text.Substring(i * 2, 2), 16)).ToArray())
                ElseIf Text.StartsWith(TagUri, StringComparison.OrdinalIgnoreCase) Then
                    Dim f = Text.Substring(TagUri.Length).Split("."c)
                    If f.Length = 4 AndAlso f(0).Length = 1 AndAlso GS1.Conversion.IsDigits(f(0)) Then
                        Tag = New SGTIN96(CInt(f(0)), f(1), f(2), ParseSerial(f(3)))
                    End If
                ElseIf Text.StartsWith(IdUri, StringComparison.OrdinalIgnoreCase) Then
                    Dim f = Text.Substring(IdUri.Length).Split("."c)
                    If f.Length = 3 Then Tag = New SGTIN96(0, f(0), f(1), ParseSerial(f(2)))
                End If
            Catch ex As ArgumentException
                Tag = Nothing
            End Try
            Return Tag IsNot Nothing
        End Function

        ''' <summary>The tag's binary encoding as hex digits (upper case).</summary>
        Public Shared Function WriteTag(Tag As EPCEncoding) As String
            Return String.Concat(Tag.GetBytes().Select(Function(b) b.ToString("X2")))
        End Function

        ''' <summary>A decimal serial without leading zeros (the standard's rule for SGTIN-96).</summary>
        Private Shared Function ParseSerial(Text As String) As ULong
            If Not GS1.Conversion.IsDigits(Text) OrElse (Text.Length > 1 AndAlso Text(0) = "0"c) OrElse Text.Length > 12 Then
                Throw New ArgumentException("Serial must be a decimal number without leading zeros.")
            End If
            Return ULong.Parse(Text)
        End Function

    End Class

End Namespace
