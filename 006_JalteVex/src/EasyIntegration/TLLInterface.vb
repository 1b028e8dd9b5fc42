#Region "Imports"

Imports Microsoft.Win32
Imports System.Net
Imports System.Threading

#End Region

Namespace EasyIntegration
''' <summary>
''' InitChunk wrapper for some simple integration in client applications.
''' </summary>
Public Class TLLInterface
#Region "TLL Interface"

    Private CanBeInitialized As Boolean = True

    Private objChunk As TLLInitChunk = Nothing

    ''' <summary>
    ''' Hardware ID generator.
    ''' </summary>
    Public Property HWID As New HardwareID

    ''' <summary>
    ''' License file verification component.
    ''' </summary>
    Public Property LicenseVerificator As New LicenseVerification

    ''' <summary>
    ''' Last verification result. You may print it when registration error occurs.
    ''' </summary>
    Public Property LastVerificationResult As String = ""

    ''' <summary>
    ''' Registration form configuration.
    ''' </summary>
    Public Property RegistrationFormConfig As New RegistrationFormConfiguration

    ''' <summary>
    ''' List of texts used by Registration form. Please fill
    ''' this vector before ShowRegisterForm function invoke.
    ''' You may use it for example for localization. Each text
    ''' has its own ID in the list. If you will need to translate
    ''' text to different language, just keep same text ID and
    ''' text for same language on ID position and ID+1 position.
    ''' </summary>
    Public Property RegistrationFormTranslations As New List(Of String)

    ''' <summary>
    ''' Modal nag screen configuration
    ''' </summary>
    Public Property NagScreenConfig As New NagScreenConfiguration

    ''' <summary>
    ''' Used initialization chunk which is provided by license library.
    ''' </summary>
    Public ReadOnly Property InitChunk As TLLInitChunk
        Get
            Return objChunk
        End Get
    End Property

    ''' <summary>
    ''' Will be pointer to file with license key.
    ''' </summary>
    Public ReadOnly Property CurrentLicenseFilePath
        Get
            Return TagToPathConvertor.ReplacePathTags(objChunk.LicenseFilePath)
        End Get
    End Property

    ''' <summary>
    ''' Creates TLLInterface instance. Remember that this class is designed so
    ''' that each method uses instance of TLLInitChunk initialized by ComInitializeObj
    ''' or ComInitializeBytes. If you plan on using more then one module / assembly
    ''' which is using this vb.net/c# library in your application, use this class
    ''' to setup global initialization data and use other functions from TLLInitChunk
    ''' class for verification, etc. purposes.
    ''' </summary>
    ''' <param name="initchunk">Initchunk from application binary file</param>
    ''' <param name="ChunkKey">Init chunk key</param>
    ''' <param name="MakeAppDPIAware">Defines if current application should be scaled by Windows system</param>
    Public Sub New(initchunk() As Byte, Optional ChunkKey As String = "CHUNK_KEY_PLACEHOLDER", Optional MakeAppDPIAware As Boolean = False)
        If MakeAppDPIAware Then DPIAwareness.SetDpiAwareness()
        LoadTranslationsOfRegForm()

        ComInitializeBytes(initchunk, ChunkKey)
    End Sub

    ''' <summary>
    ''' Creates TLLInterface instance. Remember that this class is designed so
    ''' that each method uses instance of TLLInitChunk initialized by ComInitializeObj
    ''' or ComInitializeBytes. If you plan on using more then one module / assembly
    ''' which is using this vb.net/c# library in your application, use this class
    ''' to setup global initialization data and use other functions from TLLInitChunk
    ''' class for verification, etc. purposes.
    ''' </summary>
    ''' <param name="chunk">Initchunk from application binary file</param>
    ''' <param name="MakeAppDPIAware">Defines if current application should be scaled by Windows system</param>
    Public Sub New(chunk As TLLInitChunk, Optional MakeAppDPIAware As Boolean = False)
        If MakeAppDPIAware Then DPIAwareness.SetDpiAwareness()
        LoadTranslationsOfRegForm()

        ComInitializeObj(chunk)
    End Sub

    ''' <summary>
    ''' Creates class instance without initialization. Pass the initialization
    ''' chunk later through ComInitializeObj or ComInitializeBytes.
    ''' </summary>
    ''' <param name="MakeAppDPIAware">Defines if current application should be scaled by Windows system</param>
    Public Sub New(Optional MakeAppDPIAware As Boolean = False)
        If MakeAppDPIAware Then DPIAwareness.SetDpiAwareness()
        LoadTranslationsOfRegForm()
    End Sub

    ''' <summary>
    ''' Creates class instance.
    ''' </summary>
    Public Sub New()
        LoadTranslationsOfRegForm()
    End Sub

    ''' <summary>
    ''' Initializes component; if you instantiated it using empty parameterless
    ''' constructor and decided to use initialization key stored in additional file
    ''' then you have to pass initialization chunk through this method.
    ''' </summary>
    ''' <param name="chunk">Initialization chunk</param>
    Public Sub ComInitializeObj(ByVal chunk As TLLInitChunk)
        If Not CanBeInitialized Then Throw New Exception("TLLInterface class cannot be reinitialized.")

        objChunk = chunk

        LicenseVerificator.SetPublicKey(objChunk.PublicKey)
        LicenseVerificator.ObfuscationPassword = objChunk.ObfuscationPass

        SetLicenseInformation()
        IsLicenseValid()

        CanBeInitialized = False
    End Sub

    ''' <summary>
    ''' Initializes component; if you instantiated it using empty parameterless
    ''' constructor and decided to use initialization key stored in additional file
    ''' then you have to pass initialization chunk through this method.
    ''' </summary>
    ''' <param name="initchunk">Initialization chunk</param>
    ''' <param name="ChunkKey">Init chunk key</param>
    Public Sub ComInitializeBytes(initchunk() As Byte, Optional ChunkKey As String = "CHUNK_KEY_PLACEHOLDER")
        If Not CanBeInitialized Then Throw New Exception("TLLInterface class cannot be reinitialized.")

        ChunkInit(initchunk, ChunkKey)
        SetLicenseInformation()
        IsLicenseValid()

        CanBeInitialized = False
    End Sub

    ''' <summary>
    ''' Decrypt initialization chunk stored in additional resource file.
    ''' </summary>
    Private Sub ChunkInit(initchunk() As Byte, chunkkey As String)
        Dim DATA As String = Convert.ToBase64String(initchunk)
        Dim data_dec As String = enc.DecryptString(DATA, chunkkey)

        objChunk = JsonHelper.JsonDeserialize(Of TLLInitChunk)(data_dec)
        LicenseVerificator.SetPublicKey(objChunk.PublicKey)
        LicenseVerificator.ObfuscationPassword = objChunk.ObfuscationPass
    End Sub

    ''' <summary>
    ''' Prepares list of Registration form translations and sets english text inside
    ''' </summary>
    Private Sub LoadTranslationsOfRegForm()

        RegistrationFormTranslations.Clear()

        RegistrationFormTranslations.Add("License is activated. You can enter new license below.") '0
        RegistrationFormTranslations.Add("Your hardware ID: ") '1
        RegistrationFormTranslations.Add(" (double-click to copy)") '2
        RegistrationFormTranslations.Add("We're now searching valid license online. Please wait...") '3
        RegistrationFormTranslations.Add("Your license was automatically activated.") '4
        RegistrationFormTranslations.Add("Close") '5
        RegistrationFormTranslations.Add("No license found for this PC. Please enter your serial number.") '6
        RegistrationFormTranslations.Add("We're now verifying your serial number, please wait...") '7
        RegistrationFormTranslations.Add("Your license was successfully activated.") '8
        RegistrationFormTranslations.Add("It seems we're having issues with connection to activation server. Would you like to try offline activation?") '9
        RegistrationFormTranslations.Add("You must enter valid e-mail to activate your license.") '10
        RegistrationFormTranslations.Add("All files (*.*)") '11
        RegistrationFormTranslations.Add("We're now verifying entered license, please wait...") '12
        RegistrationFormTranslations.Add("E-mail") '13
        RegistrationFormTranslations.Add("Serial number") '14
        RegistrationFormTranslations.Add("Cancel") '15
        RegistrationFormTranslations.Add("Register") '16
        RegistrationFormTranslations.Add("Buy license") '17
        RegistrationFormTranslations.Add("Load license from file") '18
        RegistrationFormTranslations.Add("License data") '19
        RegistrationFormTranslations.Add("Show more licensing options") '20
        RegistrationFormTranslations.Add("Migrate license") '21
        RegistrationFormTranslations.Add("Offline activation") '22
        RegistrationFormTranslations.Add("Auto activation") '23
        RegistrationFormTranslations.Add("Clear cache") '24
        RegistrationFormTranslations.Add("Copy HWID") '25
        RegistrationFormTranslations.Add("We have deactivated license on this computer.") '26
        RegistrationFormTranslations.Add("Actual license was cleared from registry.") '27
        RegistrationFormTranslations.Add("Hardware ID was copied to clipboard.") '28
        RegistrationFormTranslations.Add("Help") '29
        RegistrationFormTranslations.Add("License is activated. License owner:") '30
        RegistrationFormTranslations.Add("How to activate license on offline computer") '31
        RegistrationFormTranslations.Add("1. Note your hardware ID:") '32
        RegistrationFormTranslations.Add("2. Note offline activation form URL") '33
        RegistrationFormTranslations.Add("3. Visit offline activation form on any other online computer, use hardware ID above and get license file for this PC.") '34
        RegistrationFormTranslations.Add("4. Copy the activation file (using USB drive, etc) to offline computer and use it.") '35

    End Sub

    ''' <summary>
    ''' Currently loaded license
    ''' </summary>
    Public ReadOnly Property MyLicense As License
        Get
            Return l
        End Get
    End Property
    Dim l As License

    ''' <summary>
    ''' Verifies license loaded from registry or license file against embedded public key and current hwid.
    ''' </summary>
    Public Function IsLicenseValid() As Boolean

        Dim LicenseBytes() As Byte
        If objChunk.LicenseFilePath <> "" Then
            If IO.File.Exists(CurrentLicenseFilePath) = True Then
                LicenseBytes = IO.File.ReadAllBytes(CurrentLicenseFilePath)
            Else
                LicenseBytes = Nothing
            End If
        Else
            LicenseBytes = TryCast(Microsoft.Win32.Registry.GetValue(objChunk.LicenseRegistryFullPath, objChunk.RegistryValueName, Nothing), Byte())
        End If

        If (LicenseBytes IsNot Nothing) Then
            Dim strSavedLicense As String = Convert.ToBase64String(LicenseBytes)
            If (LicenseVerificator.VerifyLicenseString(strSavedLicense, LastVerificationResult, l)) Then
                LastVerificationResult = "OK"
                Return True
            Else
                Return False
            End If
        Else
            LastVerificationResult = "License in registry not present."
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gets actual hardware ID from hwid generation object. Observe generation parameters
    ''' specified by hwid class instance properties.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetActualHardwareID() As String
        Return HWID.g_strHWID
    End Function

    ''' <summary>
    ''' Sets information about license owner and version.
    ''' </summary>
    Private Sub SetLicenseInformation()
        DeveloperLicense.DeveloperLicenseContent = objChunk.TLLLicense
    End Sub

    ''' <summary>
    ''' Get path to component dll.
    ''' </summary>
    Private Function LibraryDLLPath() As String
        Dim dir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        If (Not dir.EndsWith("\")) Then
            dir = dir + "\"
        End If
        Return dir + "JalteVex.dll"
    End Function

    ''' <summary>
    ''' Registers license which is located in string strLicense
    ''' </summary>
    ''' <param name="strLicense">License content or path to license file</param>
    ''' <returns>Result message. If OK, license was saved to registry or license file.</returns>
    Public Function Register(ByVal strLicense As String) As String
        Try
            Dim strError As [String] = ""

            If (IO.File.Exists(strLicense)) Then
                Try
                    Dim filecontent As String = IO.File.ReadAllText(strLicense).Replace(" ", "+")
                    Convert.FromBase64String(filecontent)
                    ' File contains base64 string -> this is license file
                    strLicense = filecontent
                Catch ex As Exception
                    ' File contains binary data -> convert it
                    strLicense = Convert.ToBase64String(IO.File.ReadAllBytes(strLicense)).Replace(" ", "+")
                End Try
            End If

            Dim VerificationResult = LicenseVerificator.VerifyLicenseString(strLicense, strError, l)
            If VerificationResult Then
                Dim LicenseBinaryContent As Byte() = Convert.FromBase64String(strLicense.Replace(" ", "+"))

                If objChunk.LicenseFilePath <> "" Then
                    Dim fld As String = IO.Path.GetDirectoryName(CurrentLicenseFilePath)
                    If IO.Directory.Exists(fld) = False Then IO.Directory.CreateDirectory(fld)
                    IO.File.WriteAllBytes(CurrentLicenseFilePath, LicenseBinaryContent)
                Else
                    Registry.SetValue(objChunk.LicenseRegistryFullPath, objChunk.RegistryValueName, LicenseBinaryContent, RegistryValueKind.Binary)
                End If

                Return "OK"
            Else
                Try
                    Convert.FromBase64String(strLicense.Replace(" ", "+"))
                    Return "The license data are invalid."
                Catch ex2 As Exception
                    Return strError
                End Try
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sends request to activation server for trial license
    ''' </summary>
    ''' <returns>OK if license was created and copied at correct place</returns>
    ''' <param name="Email">Trial license owner e-mail</param>
    Public Function ActivateTrial(Optional ByVal Email As String = "") As String
        Dim strRequestTrial As String = "qt=activate-trial&hwid=" & HWID.g_strHWID() & "&productid=" & objChunk.ProductID & "&hostname=" & GetLocalHostName()
        If Email <> "" Then strRequestTrial += "&email=" & Email
        Dim mresult = WebRequestManager.MakeRequest(objChunk.APIURL, strRequestTrial, "error|")

        If Register(mresult) = "OK" Then Return "OK" Else Return mresult
    End Function

    ''' <summary>
    ''' Calls asynchronous hwid activation.
    ''' </summary>
    Public Sub AsyncSilentReactivation()
        Dim newThread As New Thread(AddressOf SilentReactivation)
        newThread.TrySetApartmentState(System.Threading.ApartmentState.STA)
        newThread.Start()
    End Sub

    Private Sub SilentReactivation()
        ActivateHWID()
    End Sub

    ''' <summary>
    ''' Sends request to activation server for license bound to current hardware ID
    ''' </summary>
    ''' <returns>OK if license was created and copied at correct place</returns>
    Public Function ActivateHWID() As String
        Dim strRequestTrial As String = "qt=activate-hwid&hwid=" & HWID.g_strHWID() & "&productid=" & objChunk.ProductID & "&hostname=" & GetLocalHostName()
        Dim mresult = WebRequestManager.MakeRequest(objChunk.APIURL, strRequestTrial, "error|")

        If Register(mresult) = "OK" Then Return "OK" Else Return mresult
    End Function

    ''' <summary>
    ''' Gets the local host name.
    ''' </summary>
    ''' <returns>The name of local host. In the event that an error occurs, the function returns "Unknown" string.</returns>
    Private Function GetLocalHostName() As String
        Try
            Return Dns.GetHostName()
        Catch ex As Exception
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Shows registration form.
    ''' </summary>
    ''' <param name="Owner">Form owner</param>
    ''' <param name="Title">Form title</param>
    ''' <param name="BuyNowURL">"Buy now" link URL</param>
    ''' <param name="Icon">Form icon</param>
    ''' <param name="HideAdvancedOptions">If true, advanced options won't be showed.</param>
    Public Function ShowRegistrationForm(ByVal Owner As Form, Optional ByVal Title As String = "", Optional ByVal BuyNowURL As String = "", Optional ByVal Icon As Image = Nothing, Optional ByVal HideAdvancedOptions As Boolean = False) As DialogResult
        Dim frm = New frmRegister

        RegistrationFormConfig.Title = Title
        RegistrationFormConfig.Owner = Owner
        RegistrationFormConfig.BuyNowURL = BuyNowURL
        RegistrationFormConfig.HideAdvancedOptions = HideAdvancedOptions
        RegistrationFormConfig.Icon = Icon

        If RegistrationFormConfig.Title <> "" Then frm.Text = RegistrationFormConfig.Title
        If RegistrationFormConfig.BuyNowURL <> "" Then frm.BuyNowURL = RegistrationFormConfig.BuyNowURL
        If RegistrationFormConfig.Icon IsNot Nothing Then frm.PictureBox1.Image = RegistrationFormConfig.Icon
        If RegistrationFormConfig.HideAdvancedOptions Then frm.pbMore.Visible = False

        frm.Owner = RegistrationFormConfig.Owner
        frm.ActualTLLInterface = Me
        frm.Translations = RegistrationFormTranslations
        Return frm.ShowDialog()
    End Function

    ''' <summary>
    ''' Registration form invoking according to IRegistrationFormConfiguration
    ''' </summary>
    Public Function ShowRegistrationForm() As DialogResult
        Dim frm = New frmRegister

        If RegistrationFormConfig.Title <> "" Then frm.Text = RegistrationFormConfig.Title
        If RegistrationFormConfig.BuyNowURL <> "" Then frm.BuyNowURL = RegistrationFormConfig.BuyNowURL
        If RegistrationFormConfig.Icon IsNot Nothing Then frm.PictureBox1.Image = RegistrationFormConfig.Icon
        If RegistrationFormConfig.HideAdvancedOptions Then frm.pbMore.Visible = False
        frm.DisableAutoActivation = RegistrationFormConfig.DisableAutomaticOnlineActivation

        frm.Owner = RegistrationFormConfig.Owner
        frm.ActualTLLInterface = Me
        frm.Translations = RegistrationFormTranslations
        Return frm.ShowDialog()
    End Function

#End Region

#Region "Interface TLL+"
    ''' <summary>
    ''' Activates license by given serial number.
    ''' </summary>
    ''' <param name="serial">Serial number.</param>
    ''' <param name="name">Purchaser - name.</param>
    ''' <param name="surname">Purchaser - surname.</param>
    ''' <param name="email">Purchaser - email address.</param>
    Public Function ActivateSerial(serial As String, Optional name As String = "", Optional surname As String = "", Optional email As String = "") As String

        Dim strRequestLicense As String = Convert.ToString((Convert.ToString((Convert.ToString((Convert.ToString("qt=activate-serial&hwid=" & HWID.g_strHWID() & "&serial=")) & serial & "&cname=")) & name & "&csurname=")) & surname & "&cemail=") & email
        strRequestLicense += "&hostname=" + GetLocalHostName()
        Dim mresult As String = WebRequestManager.MakeRequest(objChunk.APIURL, strRequestLicense, "error|")

        Dim load As String = Register(mresult)
        If load = "OK" Then
            Return "OK"
        Else
            Try
                Convert.FromBase64String(mresult)
                Return load
            Catch ex As Exception
                Return mresult
            End Try
        End If
    End Function

    ''' <summary>
    ''' Deactivates current license.
    ''' </summary>
    Public Function DeactivateLicense() As String

        Dim strRequestLicense As String = "qt=deactivate-license&hwid=" & HWID.g_strHWID() & "&productid=" & objChunk.ProductID
        Dim mresult As String = WebRequestManager.MakeRequest(objChunk.APIURL, strRequestLicense, "error|")

        If mresult = "OK" Then
            DeleteLicenseInRegistry()
            Return "OK"
        Else
            Return mresult
        End If
    End Function

    ''' <summary>
    ''' Check if current hardware is still licensed.
    ''' </summary>
    Public Function OnlineRevocationCheck() As Boolean

        Dim strRequestLicense As String = "qt=revocation-check&hwid=" & HWID.g_strHWID() & "&productid=" & objChunk.ProductID
        Dim mresult As String = WebRequestManager.MakeRequest(objChunk.APIURL, strRequestLicense, "error|")

        If mresult.StartsWith("error|") Then
            Return True
        ElseIf mresult = "License revoked." Or mresult = "No customer record was found." Or mresult = "License expired." Then
            DeleteLicenseInRegistry()
            Return False
        Else
            Return True
        End If
    End Function

    Dim UsageStatus As String = ""
    Dim enc As New Rijndael
    ''' <summary>
    ''' Sends usage information for application.
    ''' </summary>
    ''' <param name="strUsageStatus">User defined usage status</param>
    Public Sub AsyncSendUsageInfo(Optional strUsageStatus As String = "")
        UsageStatus = strUsageStatus
        Dim newThread As New Thread(AddressOf SendUsageInfo)
        newThread.TrySetApartmentState(System.Threading.ApartmentState.STA)
        newThread.Start()
    End Sub

    Private Sub SendUsageInfo()
        Dim strUserDefinedUsage As String = UsageStatus
        Dim strVersionDefinedUsage As String = DetectLicenseStatus()
        Dim AssemblyVersion As String = "No entry assembly"
        Try
            AssemblyVersion = System.Reflection.Assembly.GetEntryAssembly.GetName().Version.ToString
        Catch ex As Exception

        End Try

        Dim strRequest As String = "qt=startup-tracking&hwid=" & HWID.g_strHWID() & "&productid=" & objChunk.ProductID & "&lstatus=" & strVersionDefinedUsage & "&version=" & AssemblyVersion & "&note=" & strUserDefinedUsage

        WebRequestManager.MakeRequest(objChunk.APIURL, strRequest, "error|")
    End Sub

    Private Function DetectLicenseStatus() As String

        If MyLicense Is Nothing Then Return "No license present"
        If MyLicense.IsDemo Then Return "Demo/trial version"

        Return "Full version"
    End Function

    ''' <summary>
    ''' Deletes license value in registry.
    ''' </summary>
    Public Function DeleteLicenseInRegistry() As Boolean
        Try
            Dim mKey As RegistryKey = Nothing
            If InitChunk.RegistryScope = "HKEY_LOCAL_MACHINE" Then
                mKey = Registry.LocalMachine.OpenSubKey(objChunk.RegistryKey.Substring(1), True)
            Else
                mKey = Registry.CurrentUser.OpenSubKey(objChunk.RegistryKey.Substring(1), True)
            End If

            mKey.DeleteValue(objChunk.RegistryValueName)

            l = Nothing

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Nag screen"
    ''' <summary>
    ''' Shows nag screen form according to specified parameters.
    ''' </summary>
    Public Function ShowNagScreen() As DialogResult
        Dim frm = New frmNagScreen

        frm.Owner = NagScreenConfig.WindowParent
        frm.Text = NagScreenConfig.WindowTitle
        frm.lblMain.Text = NagScreenConfig.MainLabelText
        frm.intWaitInterval = NagScreenConfig.CloseTimeout
        frm.lblMoreInfo.Text = NagScreenConfig.MoreInformationText
        frm.strLink = NagScreenConfig.PurchaseLink
        frm.Button2.Visible = NagScreenConfig.ShowEnterLicenseButton
        frm.lblLink.Text = NagScreenConfig.PurchaseLinkText
        frm.Button2.Text = NagScreenConfig.EnterLicenseButtonText
        frm.GroupBox1.Text = NagScreenConfig.MoreInformationGroupboxHeaderText
        frm.tlli = Me

        Return frm.ShowDialog()
    End Function
#End Region

    Private Function NeedAdministratorPermissions() As Boolean
        If InitChunk.RegistryScope.StartsWith("HKEY_CURRENT") Then Return False Else Return True
    End Function

End Class

End Namespace
