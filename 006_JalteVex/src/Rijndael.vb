Imports System.Security.Cryptography

''' <summary>
''' Decrypts data handed to the library (the encrypted init chunk, obfuscated licences). The data are
''' base64 of a 16-byte IV followed by the AES (Rijndael, 128-bit block) CBC cipher text with PKCS7
''' padding; the 256-bit key is derived from the key text with PBKDF2 (Rfc2898DeriveBytes, the IV as
''' salt, 1000 iterations).
''' </summary>
Public Class Rijndael

    Public Function DecryptString(Data As String, Key As String) As String
        Dim bytes As Byte() = Convert.FromBase64String(Data)
        Dim iv(15) As Byte
        Array.Copy(bytes, iv, 16)
        Using aes As New RijndaelManaged, kdf As New Rfc2898DeriveBytes(Key, iv, 1000)
            aes.Key = kdf.GetBytes(32)
            aes.IV = iv
            Using dec As ICryptoTransform = aes.CreateDecryptor()
                Return System.Text.Encoding.UTF8.GetString(dec.TransformFinalBlock(bytes, 16, bytes.Length - 16))
            End Using
        End Using
    End Function

End Class
