Namespace GS1

    Public NotInheritable Class Conversion

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The GTIN-14 of a company prefix and item reference (13 digits together): the indicator digit
        ''' (the item reference's first digit), the company prefix, the rest of the item reference and,
        ''' when asked for, the GS1 check digit.
        ''' </summary>
        Public Shared Function ToFullGTIN(CompanyPrefix As String, ItemRef As String, IncludeCheckDigit As Boolean) As String
            If Not IsDigits(CompanyPrefix) OrElse Not IsDigits(ItemRef) OrElse CompanyPrefix.Length + ItemRef.Length <> 13 Then
                Throw New ArgumentException("Company prefix and item reference must be 13 digits together.")
            End If
            Dim gtin = ItemRef.Substring(0, 1) & CompanyPrefix & ItemRef.Substring(1)
            Return If(IncludeCheckDigit, gtin & CheckDigit(gtin), gtin)
        End Function

        ''' <summary>
        ''' GS1 mod-10: weights 3 and 1 alternate from the rightmost digit; the check digit brings the sum to a multiple of 10.
        ''' </summary>
        Private Shared Function CheckDigit(Digits As String) As Integer
            Dim sum = 0
            For i = 0 To Digits.Length - 1
                sum += (AscW(Digits(Digits.Length - 1 - i)) - AscW("0"c)) * If(i Mod 2 = 0, 3, 1)
            Next
            Return (10 - sum Mod 10) Mod 10
        End Function

        ''' <summary>
        ''' True for a non-empty text of the digits 0 to 9 only.
        ''' </summary>
        Friend Shared Function IsDigits(Text As String) As Boolean
            Return Not String.IsNullOrEmpty(Text) AndAlso Text.All(Function(c) c >= "0"c AndAlso c <= "9"c)
        End Function

    End Class

End Namespace
