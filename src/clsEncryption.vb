Imports System.Security.Cryptography
Imports System.Text

Public Class clsEncryption

    ''' <summary>
    ''' AES, keyed from the SHA-256 hash of pKey, with a new IV ahead of the cipher text. The result
    ''' is Base64, so it holds no ';'.
    ''' </summary>
    Public Function EncryptStr(pText As String, pKey As String) As String
        Dim tBytes As Byte() = Encoding.UTF8.GetBytes(pText)
        Using tAes As Aes = CreateCipher(pKey)
            tAes.GenerateIV()
            Dim tCipher As Byte() = tAes.CreateEncryptor().TransformFinalBlock(tBytes, 0, tBytes.Length)
            Return Convert.ToBase64String(tAes.IV.Concat(tCipher).ToArray())
        End Using
    End Function

    Public Function DecryptStr(pText As String, pKey As String) As String
        Dim tBytes As Byte() = Convert.FromBase64String(pText)
        Using tAes As Aes = CreateCipher(pKey)
            tAes.IV = tBytes.Take(16).ToArray()
            Return Encoding.UTF8.GetString(tAes.CreateDecryptor().TransformFinalBlock(tBytes, 16, tBytes.Length - 16))
        End Using
    End Function

    Private Function CreateCipher(pKey As String) As Aes
        Dim tAes As Aes = Aes.Create()
        Using tSha As SHA256 = SHA256.Create()
            tAes.Key = tSha.ComputeHash(Encoding.UTF8.GetBytes(pKey))
        End Using
        Return tAes
    End Function

End Class
