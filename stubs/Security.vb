' Stand-in for the maker's CoUtility.Security: reversible encryption of passwords, done by AES of
' .NET's own library. The same text always gives the same cipher, so stored passwords can be matched.
Imports System.Security.Cryptography
Imports System.Text

Namespace CoUtility
    Public Class Security
        Private ReadOnly mAes As Aes = CreateAes()

        Private Shared Function CreateAes() As Aes
            Dim lAes As Aes = Aes.Create()
            lAes.Key = SHA256.HashData(Encoding.UTF8.GetBytes("CoUtility.Security"))
            Return lAes
        End Function

        Public Function Encrypt(ByVal psText As String) As String
            Return Convert.ToBase64String(mAes.EncryptCbc(Encoding.UTF8.GetBytes(If(psText, "")), New Byte(15) {}))
        End Function

        Public Function Decrypt(ByVal psCipher As String) As String
            Return Encoding.UTF8.GetString(mAes.DecryptCbc(Convert.FromBase64String(psCipher), New Byte(15) {}))
        End Function
    End Class
End Namespace
