''' <summary>
''' Licence of this library held by the product's developer, set from the init chunk.
''' </summary>
Public Class DeveloperLicense

    Public Shared Property DeveloperLicenseContent As String = ""

End Class
