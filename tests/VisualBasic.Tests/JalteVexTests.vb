Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.ExceptionServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports ActivationServer
Imports JalteVex
Imports JalteVex.EasyIntegration
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Xunit

''' <summary>
''' JalteVex (006), jobs J22-J28. Each test keeps its licence in a registry key of its own. Every
''' licence made here is bound to a hardware ID that is not this machine's, so none passes.
''' </summary>
Public Class JalteVexTests
    Implements IDisposable

    ''' <summary>
    ''' Shared by every test instance, so the public key that NewChunk puts in each chunk matches
    ''' what ForeignLicence(SigningKey) signs with. J23 signs with a second key to reach the
    ''' signature failure.
    ''' </summary>
    Private Shared ReadOnly SigningKey As New RSACryptoServiceProvider(1024)
    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own key under HKEY_CURRENT_USER,
    ''' which Dispose deletes. The leading backslash matches the form TLLInitChunk.RegistryKey
    ''' expects.
    ''' </summary>
    Private ReadOnly strKey As String = "\Software\VisualBasic.Tests\" & Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' An empty url leaves APIURL empty, which J25's offline test needs; every chunk points
    ''' licences at this test's own key and value name.
    ''' </summary>
    Private Function NewChunk(Optional url As String = "") As TLLInitChunk
        Return New TLLInitChunk With {.PublicKey = SigningKey.ToXmlString(False), .RegistryKey = strKey,
            .RegistryValueName = "License", .ProductID = "VBTESTS", .APIURL = url}
    End Function

    ''' <summary>
    ''' Reads the value straight from the registry, not through TLLInterface; it is Nothing when the
    ''' key or value is absent.
    ''' </summary>
    Private ReadOnly Property StoredLicence As Object
        Get
            Return Registry.GetValue("HKEY_CURRENT_USER" & strKey, "License", Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Writes raw bytes as a binary value at the place TLLInterface reads its licence from.
    ''' </summary>
    Private Sub StoreLicence(data As Byte())
        Registry.SetValue("HKEY_CURRENT_USER" & strKey, "License", data, RegistryValueKind.Binary)
    End Sub

    ''' <summary>A licence signed with key for another computer.</summary>
    Private Shared Function ForeignLicence(key As RSACryptoServiceProvider) As String
        ' This HWID is not the one HardwareID.g_strHWID yields here, so even a correctly signed
        ' licence fails the final hardware check.
        Dim xml As Byte() = Encoding.UTF8.GetBytes(XMLSerializeHelper.XMLSerialize(New License With {.OwnerName = "Test", .HWID = "0000-0000-0000-0000-0000"}))
        ' Same layout LicenseVerification parses: base64 XML, a dot, then base64 of the SHA-256
        ' signature over those same XML bytes.
        Dim signed As String = Convert.ToBase64String(xml) & "." & Convert.ToBase64String(key.SignData(xml, "SHA256"))
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(signed))
    End Function

    ''' <summary>Encrypts as a host does its init chunk (see JalteVex.Rijndael).</summary>
    Private Shared Function Encrypt(text As String, key As String) As Byte()
        ' RijndaelManaged defaults to a 128-bit block, CBC and PKCS7, which is what
        ' Rijndael.DecryptString assumes.
        Using aes As New RijndaelManaged
            aes.GenerateIV()
            ' The random IV also serves as the PBKDF2 salt, so the decrypting side can derive the
            ' same 32-byte key from the first 16 bytes.
            Using kdf As New Rfc2898DeriveBytes(key, aes.IV, 1000)
                aes.Key = kdf.GetBytes(32)
            End Using
            Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
            ' Returns raw bytes, the IV followed by the cipher text, not base64; J22 passes them
            ' to TLLInterface's byte-array constructor.
            Return aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray()
        End Using
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the OS choose a free loopback port, which is read and then released for
        ' StandIn or, in J24, left unused so requests fail.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Calls show, which opens the modal form named formName; once that form is up, runs script on
    ''' another thread and then closes the form.
    ''' </summary>
    Private Shared Function WithDialog(show As Func(Of DialogResult), formName As String, script As Action(Of Form)) As DialogResult
        ' Carries an exception from the script's thread back to the test thread once show returns.
        Dim failure As Exception = Nothing
        Dim onIdle As EventHandler = Nothing
        ' Application.Idle fires on the UI thread while the modal dialog's loop runs. The handler
        ' waits until the named form is visible, then unsubscribes so the script starts only once.
        onIdle = Sub(s, e)
                     Dim frm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = formName AndAlso f.Visible)
                     If frm Is Nothing Then Return
                     RemoveHandler Application.Idle, onIdle
                     ' The script runs off the UI thread because it blocks in WaitUntil while the
                     ' form must keep handling messages; controls are reached through Invoke.
                     Task.Run(Sub()
                                  Try
                                      script(frm)
                                      ' Closing from code counts as UserClosing, so it ends the
                                      ' dialog only when no FormClosing handler cancels it.
                                      frm.Invoke(Sub() frm.Close())
                                  Catch ex As Exception
                                      failure = ex
                                      ' Dispose rather than Close, so a form that cancels closing,
                                      ' such as the nag screen during its countdown, still leaves
                                      ' the modal loop.
                                      frm.Invoke(Sub() frm.Dispose())
                                  End Try
                              End Sub)
                 End Sub
        AddHandler Application.Idle, onIdle
        ' Blocks in the modal loop until the script closes or disposes the form.
        Dim result As DialogResult = show()
        ' Rethrows with the original stack, so an assertion failing on the script's thread fails
        ' the test.
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
        Return result
    End Function

    Private Shared Function Find(frm As Form, name As String) As Control
        ' Searches nested containers too; index 0 throws when no control has that name.
        Return frm.Controls.Find(name, True)(0)
    End Function

    ''' <summary>Waits until condition holds, testing it whenever a control's text, state or colour changes.</summary>
    Private Shared Sub WaitUntil(condition As Func(Of Boolean), ParamArray controls As Control())
        ' Each Set wakes one wait and the condition is re-tested after each wake, so a change made
        ' before WaitOne starts is still caught.
        Using changed As New AutoResetEvent(False)
            Dim handler As EventHandler = Sub(s, e) changed.Set()
            For Each c As Control In controls
                AddHandler c.TextChanged, handler
                AddHandler c.EnabledChanged, handler
                AddHandler c.ForeColorChanged, handler
            Next
            Try
                While Not condition()
                    ' Fifteen seconds without any change fails, with the first control's text
                    ' showing where the form stopped.
                    If Not changed.WaitOne(15000) Then Throw New TimeoutException(controls(0).Text)
                End While
            Finally
                For Each c As Control In controls
                    RemoveHandler c.TextChanged, handler
                    RemoveHandler c.EnabledChanged, handler
                    RemoveHandler c.ForeColorChanged, handler
                Next
            End Try
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Substring(1) drops the leading backslash because DeleteSubKeyTree takes a path relative
        ' to HKEY_CURRENT_USER; False avoids an error when the test never created the key.
        Registry.CurrentUser.DeleteSubKeyTree(strKey.Substring(1), False)
    End Sub

    <Fact>
    Public Sub J22_InitialisesFromChunkOrEncryptedChunk_AndVerifiesTheStoredLicence()
        Dim tlli As New TLLInterface(NewChunk())
        Assert.False(tlli.IsLicenseValid())
        Assert.Equal("License in registry not present.", tlli.LastVerificationResult)

        ' The constructor decrypts the bytes with the same key text and must recover the settings
        ' serialized as JSON.
        Dim fromBytes As New TLLInterface(Encrypt(JsonConvert.SerializeObject(NewChunk()), "chunk key"), "chunk key")
        Assert.Equal("VBTESTS", fromBytes.InitChunk.ProductID)
        Assert.Equal(SigningKey.ToXmlString(False), fromBytes.InitChunk.PublicKey)
        Assert.Equal("License in registry not present.", fromBytes.LastVerificationResult)

        ' The registry holds the decoded licence bytes, not its base64 text.
        StoreLicence(Convert.FromBase64String(ForeignLicence(SigningKey)))
        Assert.False(tlli.IsLicenseValid())
        Assert.Equal("The license is issued for another computer.", tlli.LastVerificationResult)
        ' MyLicense stays Nothing because VerifyLicenseString sets Lic only after every check
        ' passes.
        Assert.Null(tlli.MyLicense)

        Dim name As String = Guid.NewGuid().ToString("N") & ".lic"
        Dim chunk As TLLInitChunk = NewChunk()
        ' TagToPathConvertor turns %APPDIR% into the base directory without its trailing
        ' separator, so this names the file written next.
        chunk.LicenseFilePath = "%APPDIR%\" & name
        File.WriteAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Encoding.UTF8.GetBytes("no licence"))
        Try
            Dim fromFile As New TLLInterface(chunk)
            ' "no licence" contains no dot, so parts(1) throws inside the Try and yields the
            ' unsigned message.
            Assert.Equal("The license is not signed.", fromFile.LastVerificationResult)
        Finally
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name))
        End Try
    End Sub

    <Fact>
    Public Sub J23_RegisterRefusesWhatDoesNotVerify_WithItsMessage()
        Dim tlli As New TLLInterface(NewChunk())
        ' Text that is neither a file nor valid base64 is refused with VerifyLicenseString's first
        ' message.
        Assert.Equal("The license is not valid base64 data.", tlli.Register("not a licence!"))

        Dim textFile As String = Path.GetTempFileName(), binaryFile As String = Path.GetTempFileName()
        Try
            File.WriteAllText(textFile, ForeignLicence(SigningKey))
            File.WriteAllBytes(binaryFile, Convert.FromBase64String(ForeignLicence(SigningKey)))
            Assert.Equal("The license data are invalid.", tlli.Register(textFile))
            Assert.Equal("The license data are invalid.", tlli.Register(binaryFile))
            ' Refused licences, from text or binary files, leave nothing stored.
            Assert.Null(StoredLicence)
        Finally
            File.Delete(textFile)
            File.Delete(binaryFile)
        End Try

        Dim message As String = "", lic As License = Nothing
        Using otherKey As New RSACryptoServiceProvider(1024)
            ' The format is valid but the key differs, so VerifyData fails.
            Assert.False(tlli.LicenseVerificator.VerifyLicenseString(ForeignLicence(otherKey), message, lic))
        End Using
        Assert.Equal("The license signature is not valid.", message)
        ' "unsigned" has no dot, so it is the missing second part that makes it unsigned; Lic is
        ' reset to Nothing on entry.
        Assert.False(tlli.LicenseVerificator.VerifyLicenseString(Convert.ToBase64String(Encoding.UTF8.GetBytes("unsigned")), message, lic))
        Assert.Equal("The license is not signed.", message)
        Assert.Null(lic)
    End Sub

    <Fact>
    Public Sub J24_OnlineCallsGetTheServersRefusal_OrAnErrorResultWhenItIsDown()
        Dim port As Integer = FreePort()
        Dim server As New StandIn(port)
        Dim usage As New TaskCompletionSource(Of String)
        ' Raised on the server thread after the answer is sent; TrySetResult keeps only the first
        ' usage request.
        AddHandler server.Refused, Sub(request, answer)
                                       If request.StartsWith("qt=startup-tracking") Then usage.TrySetResult(request)
                                   End Sub
        server.Start()
        Try
            Dim tlli As New TLLInterface(NewChunk("http://127.0.0.1:" & port & "/"))
            Assert.Equal(StandIn.Refusals("activate-hwid"), tlli.ActivateHWID())
            Assert.Equal(StandIn.Refusals("activate-serial"), tlli.ActivateSerial("ABCD-1234"))
            Assert.Equal(StandIn.Refusals("activate-trial"), tlli.ActivateTrial("user@example.com"))
            Assert.Equal(StandIn.Refusals("deactivate-license"), tlli.DeactivateLicense())
            StoreLicence(New Byte() {1, 2, 3})
            ' The server's refusal makes the revocation check return False and removes the stored
            ' licence.
            Assert.False(tlli.OnlineRevocationCheck())
            Assert.Null(StoredLicence)
            tlli.AsyncSendUsageInfo("note")
            Assert.True(usage.Task.Wait(15000))
            ' The licence removed above is reported through the lstatus form field.
            Assert.Contains("&lstatus=No license present&", usage.Task.Result)
        Finally
            server.Stop()
        End Try

        Dim down As New TLLInterface(NewChunk("http://127.0.0.1:" & FreePort() & "/"))
        ' With nothing listening, the online calls return text starting with error| instead of
        ' throwing.
        Assert.StartsWith("error|", down.ActivateHWID())
        Assert.StartsWith("error|", down.ActivateSerial("ABCD-1234"))
        ' An unreachable server does not count as revocation.
        Assert.True(down.OnlineRevocationCheck())
    End Sub

    <Fact>
    Public Sub J25_RegistrationFormWithoutActivationServerIsOffline()
        Dim tlli As New TLLInterface(NewChunk())
        WithDialog(AddressOf tlli.ShowRegistrationForm, "frmRegister",
                   Sub(frm)
                       Dim progress As Control = Find(frm, "lblProgress"), serial As Control = Find(frm, "txtSerial")
                       Dim ok As Button = Find(frm, "btnOK")
                       ' Offline, the progress label shows the hardware ID.
                       Assert.Equal("Your hardware ID: " & tlli.GetActualHardwareID(), progress.Text)
                       Assert.Equal("License data", Find(frm, "gpbSerial").Text)
                       Assert.True(Find(frm, "lblLicenseFromFile").Visible)
                       ' OK with an empty serial changes nothing and leaves the button enabled.
                       frm.Invoke(Sub() ok.PerformClick())
                       Assert.Equal("Your hardware ID: " & tlli.GetActualHardwareID(), progress.Text)
                       Assert.True(ok.Enabled)
                       frm.Invoke(Sub()
                                      serial.Text = "not a licence!"
                                      ok.PerformClick()
                                  End Sub)
                       ' Waits because the verification message and red colour may appear after
                       ' the click returns.
                       WaitUntil(Function() progress.Text = "The license is not valid base64 data." AndAlso progress.ForeColor = Color.Red, progress)
                   End Sub)
    End Sub

    <Fact>
    Public Sub J25_RegistrationFormOnlineShowsTheRefusalOfASerial()
        Dim port As Integer = FreePort()
        Dim server As New StandIn(port)
        server.Start()
        Try
            Dim tlli As New TLLInterface(NewChunk("http://127.0.0.1:" & port & "/"))
            Dim result As DialogResult = WithDialog(AddressOf tlli.ShowRegistrationForm, "frmRegister",
                Sub(frm)
                    Dim progress As Control = Find(frm, "lblProgress"), serial As Control = Find(frm, "txtSerial")
                    Dim ok As Button = Find(frm, "btnOK")
                    ' The online form first tries hardware-ID activation by itself; this waits for
                    ' that to end, shown as translation 6 with OK enabled again.
                    WaitUntil(Function() progress.Text = tlli.RegistrationFormTranslations(6) AndAlso ok.Enabled, progress, ok)
                    frm.Invoke(Sub()
                                   serial.Text = "ABCD-1234"
                                   ok.PerformClick()
                               End Sub)
                    WaitUntil(Function() progress.Text = StandIn.Refusals("activate-serial"), progress)
                End Sub)
            ' The script closes the form without a licence being accepted, so the dialog returns
            ' Cancel.
            Assert.Equal(DialogResult.Cancel, result)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub J26_NagScreenCarriesItsConfiguration_AndClosesOnlyAfterItsTimeout()
        Dim tlli As New TLLInterface(NewChunk())
        With tlli.NagScreenConfig
            .WindowTitle = "Trial version"
            .MainLabelText = "This copy is not registered."
            ' Three seconds, counted down one per Timer1 tick.
            .CloseTimeout = 3
            .MoreInformationText = "A licence removes this screen."
            .PurchaseLink = "https://shop.example/"
            .PurchaseLinkText = "Buy now"
            .EnterLicenseButtonText = "Enter licence"
            .MoreInformationGroupboxHeaderText = "Why"
        End With
        WithDialog(AddressOf tlli.ShowNagScreen, "frmNagScreen",
                   Sub(frm)
                       Dim nag As frmNagScreen = frm
                       Assert.Equal("Trial version", nag.Text)
                       Assert.Equal("This copy is not registered.", Find(nag, "lblMain").Text)
                       Assert.Equal("A licence removes this screen.", Find(nag, "lblMoreInfo").Text)
                       Assert.Equal("Buy now", Find(nag, "lblLink").Text)
                       Assert.Equal("Enter licence", Find(nag, "Button2").Text)
                       Assert.True(Find(nag, "Button2").Visible)
                       Assert.Equal("Why", Find(nag, "GroupBox1").Text)
                       Assert.Equal("https://shop.example/", nag.strLink)
                       Assert.Same(tlli, nag.tlli)
                       Dim close As Control = Find(frm, "Button1")
                       Assert.False(close.Enabled)
                       ' Refused by FormClosing while intWaitInterval is above zero.
                       frm.Invoke(Sub() frm.Close())
                       Assert.True(frm.Visible)
                       ' Timer1 reaching zero enables Button1; WithDialog's Close then succeeds.
                       WaitUntil(Function() close.Enabled, close)
                   End Sub)
    End Sub

    <Fact>
    Public Sub J27_DeleteLicenseInRegistry()
        Dim tlli As New TLLInterface(NewChunk())
        StoreLicence(New Byte() {1, 2, 3})
        Assert.True(tlli.DeleteLicenseInRegistry())
        Assert.Null(StoredLicence)
        Assert.Null(tlli.MyLicense)
        ' False once nothing is left to delete.
        Assert.False(tlli.DeleteLicenseInRegistry())
    End Sub

    <Fact>
    Public Sub J28_XMLSerializeHelperRoundTrip_AndVersionInfo()
        Dim chunk As TLLInitChunk = NewChunk("http://127.0.0.1:1/")
        Dim back As TLLInitChunk = New XMLSerializeHelper().iXMLDeserialize(Of TLLInitChunk)(XMLSerializeHelper.XMLSerialize(chunk))
        Assert.Equal(chunk.PublicKey, back.PublicKey)
        Assert.Equal(chunk.APIURL, back.APIURL)
        ' LicenseRegistryFullPath is computed, so equality shows that scope and key survived the
        ' round trip.
        Assert.Equal(chunk.LicenseRegistryFullPath, back.LicenseRegistryFullPath)
        ' Malformed XML gives Nothing rather than an exception, which VerifyLicenseString depends
        ' on.
        Assert.Null(XMLSerializeHelper.XMLDeserialize(Of TLLInitChunk)("not xml"))

        Assert.Equal(GetType(VersionInfo).Assembly.GetName().Version, VersionInfo.AssemblyVersion)
        Assert.Equal(VersionInfo.AssemblyVersion, New VersionInfo().iAssemblyVersion)
    End Sub

End Class
