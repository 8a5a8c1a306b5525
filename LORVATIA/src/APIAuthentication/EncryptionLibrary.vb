Imports System.Security.Cryptography
Imports System.Text

Namespace APIAuthentication.APIAuthentication.AES256Encryption
    Public Class EncryptionLibrary

        ''' <summary>
        ''' Decrypts a token made with AES-256-CBC and PKCS7 padding: the key is the SHA-256 of the
        ''' secret's UTF-8 bytes, the token is Base64 of the 16-byte IV followed by the cipher text.
        ''' </summary>
        Public Shared Function DecryptText(ByVal token As String, ByVal secret As String) As String
            Dim data As Byte() = Convert.FromBase64String(token)
            Dim iv(15) As Byte
            Array.Copy(data, iv, 16)
            Using sha As SHA256 = SHA256.Create(), aes As Aes = Aes.Create()
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(secret))
                aes.IV = iv
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                    Dim plain As Byte() = decryptor.TransformFinalBlock(data, 16, data.Length - 16)
                    Return Encoding.UTF8.GetString(plain)
                End Using
            End Using
        End Function

    End Class
End Namespace
