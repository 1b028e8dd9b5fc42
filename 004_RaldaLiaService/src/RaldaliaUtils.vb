Option Explicit On
Imports System.IO
Imports System.Runtime.CompilerServices

Public Module StreamExtensions
  Public Function ReadAllBytes(ByVal instream As System.IO.Stream) As Byte()
    If TypeOf instream Is System.IO.MemoryStream Then
      Dim ms As System.IO.MemoryStream = instream
      Return ms.ToArray
    End If

    Using memoryStream As System.IO.MemoryStream = New System.IO.MemoryStream
      instream.CopyTo(memoryStream)
      Return memoryStream.ToArray
    End Using
  End Function

End Module
Class IgnoreGuidsResolver
  Inherits Newtonsoft.Json.Serialization.DefaultContractResolver

  Protected Overrides Function CreateProperty(ByVal member As Reflection.MemberInfo, ByVal memberSerialization As Newtonsoft.Json.MemberSerialization) As Newtonsoft.Json.Serialization.JsonProperty
    Dim jp = MyBase.CreateProperty(member, memberSerialization)

    If jp.PropertyType = GetType(EventLog) Then
      jp.Ignored = True
    End If

    Return jp
  End Function

End Class
Public Class CustomContractResolverRemoveProperties
  Inherits Newtonsoft.Json.Serialization.DefaultContractResolver
  Public prop As String
  Public Sub New(prop As String)
    MyBase.New()
    MyBase.NamingStrategy = New Newtonsoft.Json.Serialization.CamelCaseNamingStrategy()
    Me.prop = prop
  End Sub

  Protected Overrides Function CreateProperty(ByVal member As System.Reflection.MemberInfo, ByVal memberSerialization As Newtonsoft.Json.MemberSerialization) As Newtonsoft.Json.Serialization.JsonProperty
    Dim jsonProperty = MyBase.CreateProperty(member, memberSerialization)

    If member.Name = Me.prop Then
      jsonProperty.ShouldSerialize = Function(instance) False
    End If

    Return jsonProperty
  End Function

End Class
Public NotInheritable Class PasswordHash
  Private TripleDes As New System.Security.Cryptography.TripleDESCryptoServiceProvider


  Public Shared Sub EncodeConfig(str As String)
    Dim tmShared As New PasswordHash("ProfanityDelay")
    Dim encryptedString As String = tmShared.EncryptData(str)
    My.Computer.FileSystem.WriteAllText(System.AppDomain.CurrentDomain.BaseDirectory + "\license.ini", encryptedString, False)
  End Sub

  Public Shared Function Encode(str As String) As String
    Dim tmShared As New PasswordHash("ProfanityDelay")
    Dim encryptedString As String = tmShared.EncryptData(str)
    Return encryptedString
  End Function

  Public Shared Function DecodeConfig() As String
    Try

      Dim tmShared As New PasswordHash("ProfanityDelay")
      Dim encryptedString As String = tmShared.DecryptData(My.Computer.FileSystem.ReadAllText(System.AppDomain.CurrentDomain.BaseDirectory + "\license.ini"))
      Return encryptedString
    Catch exCrypto As System.Security.Cryptography.CryptographicException
      Return ""
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Shared Function Decode(str As String) As String
    Try

      Dim tmShared As New PasswordHash("ProfanityDelay")
      Dim encryptedString As String = tmShared.DecryptData(str)
      Return encryptedString
    Catch exCrypto As System.Security.Cryptography.CryptographicException
      Return ""
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Shared Function GetConfig() As String
    Try

      Dim tmShared As New PasswordHash("ProfanityDelay")
      Dim encryptedString As String = tmShared.DecryptData(My.Computer.FileSystem.ReadAllText(System.AppDomain.CurrentDomain.BaseDirectory + "\license.ini"))
      Return encryptedString
    Catch exCrypto As System.Security.Cryptography.CryptographicException
      Return ""
    Catch ex As Exception
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Initializes the PasswordHash object. 
  ''' </summary>
  ''' <param name="key">The encryption key.</param>
  Public Sub New(ByVal key As String)
    TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
    TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
  End Sub

  ''' <summary>
  ''' Encrypts the plaintext using the key specified in the constructor.
  ''' </summary>
  ''' <param name="plaintext">The plaintext to encrypt.</param>
  ''' <returns>The encrypted text as a Base64 string.</returns>
  Public Function EncryptData(ByVal plaintext As String) As String
    ' Convert the plaintext string to a byte array. 
    Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)
    ' Create the stream. 
    Dim ms As New System.IO.MemoryStream()
    ' Create the encoder to write to the stream. 
    Dim encStream As New System.Security.Cryptography.CryptoStream(ms, TripleDes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
    ' Use the crypto stream to write the byte array to the stream.
    encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
    encStream.FlushFinalBlock()
    ' Convert the encrypted stream to a printable string. 
    Return Convert.ToBase64String(ms.ToArray)
  End Function

  ''' <summary>
  ''' Decrypts the encrypted text using the key specified in the constructor.
  ''' </summary>
  ''' <param name="encryptedtext">The encrypted text as a Base64 string.</param>
  ''' <returns>The decrypted plaintext string.</returns>
  Public Function DecryptData(ByVal encryptedtext As String) As String
    ' Convert the encrypted text string to a byte array. 
    Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)
    ' Create the stream. 
    Dim ms As New System.IO.MemoryStream()
    ' Create the decoder to write to the stream. 
    Dim decStream As New System.Security.Cryptography.CryptoStream(ms, TripleDes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
    ' Use the crypto stream to write the byte array to the stream.
    decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
    decStream.FlushFinalBlock()
    ' Convert the plaintext stream to a string. 
    Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
  End Function

  ''' <summary>
  ''' Truncates or expand a key so it is the specified number of bytes.
  ''' </summary>
  ''' <param name="key">The key to be truncated or expanded.</param>
  ''' <param name="length">The length, in bytes, of the generated key.</param>
  ''' <returns>A byte array containing the generated key.</returns>
  Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
    Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
    ' Hash the key.  
    Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
    Dim hash() As Byte = sha1.ComputeHash(keyBytes)
    ' Truncate or expand the hash. 
    ReDim Preserve hash(length - 1)
    Return hash
  End Function

End Class
