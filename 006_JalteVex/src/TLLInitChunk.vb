''' <summary>
''' Initialization data a host hands to TLLInterface (as this object, or as its JSON encrypted with
''' the chunk key): the public key licences are verified against and where the licence is kept.
''' </summary>
Public Class TLLInitChunk

    ''' <summary>
    ''' RSA public key (XML, as RSA.ToXmlString(False)) the product's licences are signed against.
    ''' </summary>
    Public Property PublicKey As String = ""

    ''' <summary>
    ''' Password the licence data are encrypted with; empty when they are not.
    ''' </summary>
    Public Property ObfuscationPass As String = ""

    ''' <summary>
    ''' Licence file path (may hold path tags); empty keeps the licence in the registry.
    ''' </summary>
    Public Property LicenseFilePath As String = ""

    ''' <summary>
    ''' HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE.
    ''' </summary>
    Public Property RegistryScope As String = "HKEY_CURRENT_USER"

    ''' <summary>
    ''' Registry key below the scope, starting with a backslash (\Software\Vendor\Product).
    ''' </summary>
    Public Property RegistryKey As String = ""

    Public Property RegistryValueName As String = ""

    ''' <summary>
    ''' Scope and key together, as Registry.GetValue and SetValue take them.
    ''' </summary>
    Public ReadOnly Property LicenseRegistryFullPath As String
        Get
            Return RegistryScope & RegistryKey
        End Get
    End Property

    ''' <summary>
    ''' Licence of this library held by the product's developer.
    ''' </summary>
    Public Property TLLLicense As String = ""

    Public Property ProductID As String = ""

    ''' <summary>
    ''' Activation server URL; empty for offline activation only.
    ''' </summary>
    Public Property APIURL As String = ""

End Class
