' Stands in for Westwind.Utilities.Encryption (the West Wind utility library, not served here):
' only EncryptString, which SleeveScan uses to compare the admin passcode in encrypted form.

''' <summary>
''' Deterministic string encryption: the same text and key always give the same Base64 text, so an
''' entry can be compared with a stored encrypted value.
''' </summary>
Public Class Encryption

    ''' <summary>
    ''' TripleDES (ECB, PKCS7) of the UTF-8 text under the MD5 hash of the key, as Base64.
    ''' </summary>
    Public Shared Function EncryptString(InputString As String, EncryptionKey As String) As String
        Using md5Hash As MD5 = MD5.Create(), des As TripleDES = TripleDES.Create()
            des.Key = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(EncryptionKey))
            des.Mode = CipherMode.ECB
            des.Padding = PaddingMode.PKCS7
            Dim plain As Byte() = Encoding.UTF8.GetBytes(InputString)
            Using enc As ICryptoTransform = des.CreateEncryptor()
                Return Convert.ToBase64String(enc.TransformFinalBlock(plain, 0, plain.Length))
            End Using
        End Using
    End Function

End Class
