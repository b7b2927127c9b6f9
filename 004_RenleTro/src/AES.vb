''' <summary>
''' AES-256 (CBC, PKCS7) of text. The key is the SHA-256 of the password's UTF-8 bytes; the Base64
''' cipher text is the 16-byte IV followed by the encrypted UTF-8 text.
''' </summary>
Public NotInheritable Class AES

    Private Sub New()
    End Sub

    Public Shared Function DecryptString(Password As String, CipherText As String) As String
        Dim data = Convert.FromBase64String(CipherText)
        Using alg = Global.System.Security.Cryptography.Aes.Create(), sha = SHA256.Create()
            alg.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(Password))
            alg.IV = data.Take(16).ToArray()
            Using dec = alg.CreateDecryptor(), ms As New MemoryStream(data, 16, data.Length - 16),
                  cs As New CryptoStream(ms, dec, CryptoStreamMode.Read), rd As New StreamReader(cs, Encoding.UTF8)
                Return rd.ReadToEnd()
            End Using
        End Using
    End Function

End Class

''' <summary>
''' The password station serial numbers are encrypted with. It is not shipped: the program's
''' configuration supplies it as the appSettings entry "RenleTro.Password" (Nothing when absent).
''' </summary>
Public NotInheritable Class Password

    Private Sub New()
    End Sub

    Public Shared Function [Get]() As String
        Return ConfigurationManager.AppSettings("RenleTro.Password")
    End Function

End Class
