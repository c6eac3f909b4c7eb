Imports System.Security.Cryptography
Imports System.Text

Namespace Common6

    ''' <summary>
    ''' AES encryption of settings values such as stored passwords. The key comes from the password
    ''' and salt (PBKDF2); the IV is the first 16 bytes of the given text, padded with zeros when
    ''' shorter. Nothing and empty text pass through unchanged.
    ''' </summary>
    Public Class CryptoAES

        Public Shared Function Encrypt(text As String, password As String, salt As String, iv As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            Using aes = Create(password, salt, iv), enc = aes.CreateEncryptor()
                Dim data = Encoding.UTF8.GetBytes(text)
                Return Convert.ToBase64String(enc.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        Public Shared Function Decrypt(text As String, password As String, salt As String, iv As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            Using aes = Create(password, salt, iv), dec = aes.CreateDecryptor()
                Dim data = Convert.FromBase64String(text)
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        Private Shared Function Create(password As String, salt As String, iv As String) As Aes
            Dim aes = Security.Cryptography.Aes.Create()
            Using kdf As New Rfc2898DeriveBytes(password, Encoding.UTF8.GetBytes(salt), 1000)
                aes.Key = kdf.GetBytes(32)
            End Using
            Dim ivBytes = Encoding.UTF8.GetBytes(iv)
            ReDim Preserve ivBytes(15)
            aes.IV = ivBytes
            Return aes
        End Function

    End Class

End Namespace
