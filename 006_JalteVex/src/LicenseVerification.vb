Imports System.Security.Cryptography

''' <summary>
''' Verifies licences. A licence is base64 of its data; the data (decrypted with the obfuscation
''' password when one is set, see Rijndael) are the text "A.B", where A is base64 of the License as
''' XML and B base64 of an RSA PKCS#1 SHA-256 signature of those XML bytes, made with the product's
''' private key. A licence holds only if the signature verifies against the public key and the
''' licence is bound to this computer's hardware ID.
''' </summary>
Public Class LicenseVerification

    Private strPublicKey As String = ""

    Public Property ObfuscationPassword As String = ""

    Public Sub SetPublicKey(PublicKey As String)
        strPublicKey = PublicKey
    End Sub

    ''' <summary>
    ''' Verifies a licence; Message tells why one is refused.
    ''' </summary>
    Public Function VerifyLicenseString(strLicense As String, ByRef Message As String, ByRef Lic As License) As Boolean
        Lic = Nothing
        Dim data As Byte(), content As String
        Try
            data = Convert.FromBase64String(strLicense.Replace(" ", "+"))
        Catch ex As Exception
            Message = "The license is not valid base64 data."
            Return False
        End Try
        Try
            If ObfuscationPassword <> "" Then
                content = New Rijndael().DecryptString(Convert.ToBase64String(data), ObfuscationPassword)
            Else
                content = System.Text.Encoding.UTF8.GetString(data)
            End If
        Catch ex As Exception
            Message = "The license data cannot be read."
            Return False
        End Try

        Dim parts As String() = content.Split("."c)
        Dim xml As Byte(), signature As Byte()
        Try
            xml = Convert.FromBase64String(parts(0))
            signature = Convert.FromBase64String(parts(1))
        Catch ex As Exception
            Message = "The license is not signed."
            Return False
        End Try

        Try
            Using rsa As New RSACryptoServiceProvider
                rsa.FromXmlString(strPublicKey)
                If Not rsa.VerifyData(xml, "SHA256", signature) Then
                    Message = "The license signature is not valid."
                    Return False
                End If
            End Using
        Catch ex As Exception
            Message = "The license cannot be verified: " & ex.Message
            Return False
        End Try

        Dim verified As License = XMLSerializeHelper.XMLDeserialize(Of License)(System.Text.Encoding.UTF8.GetString(xml))
        If verified Is Nothing Then
            Message = "The license content is not valid."
            Return False
        End If
        If verified.HWID <> New HardwareID().g_strHWID Then
            Message = "The license is issued for another computer."
            Return False
        End If

        Lic = verified
        Message = "OK"
        Return True
    End Function

End Class
