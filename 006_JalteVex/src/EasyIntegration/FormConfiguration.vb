Namespace EasyIntegration

''' <summary>
''' Registration form configuration, used by TLLInterface.ShowRegistrationForm.
''' </summary>
Public Class RegistrationFormConfiguration
    Public Property Title As String = ""
    Public Property Owner As Form = Nothing
    Public Property BuyNowURL As String = ""
    Public Property HideAdvancedOptions As Boolean = False
    Public Property Icon As Image = Nothing
    Public Property DisableAutomaticOnlineActivation As Boolean = False
End Class

''' <summary>
''' Nag screen configuration, used by TLLInterface.ShowNagScreen.
''' </summary>
Public Class NagScreenConfiguration
    Public Property WindowParent As Form = Nothing
    Public Property WindowTitle As String = "Unregistered version"
    Public Property MainLabelText As String = "This copy is not registered."
    ''' <summary>
    ''' Seconds before the nag screen can be closed.
    ''' </summary>
    Public Property CloseTimeout As Integer = 5
    Public Property MoreInformationText As String = ""
    Public Property PurchaseLink As String = ""
    Public Property ShowEnterLicenseButton As Boolean = True
    Public Property PurchaseLinkText As String = "Buy license"
    Public Property EnterLicenseButtonText As String = "Enter license"
    Public Property MoreInformationGroupboxHeaderText As String = "More information"
End Class

End Namespace
