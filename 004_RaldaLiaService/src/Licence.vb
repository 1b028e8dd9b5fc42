''' <summary>
''' The service's licence: its TLLInterface and the stored login password. What it allows comes
''' from a licence that verifies for this machine; without one no rules are licensed and no grace
''' period runs.
''' </summary>
Public Class Licence
    Public tlli As JalteVex.EasyIntegration.TLLInterface
    Public loginpassword As String = ""

    Public Function IsLicensed() As Boolean
        Try
            Return tlli IsNot Nothing AndAlso tlli.InitChunk IsNot Nothing AndAlso tlli.IsLicenseValid()
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Workflows allowed: none without a licence; a licence that verifies sets no limit.
    ''' </summary>
    Public ReadOnly Property RuleCount As Integer
        Get
            Return If(IsLicensed(), Integer.MaxValue, 0)
        End Get
    End Property

    ''' <summary>
    ''' A demo licence that verifies runs as the grace period.
    ''' </summary>
    Public ReadOnly Property isGracePeriodEnabled As Boolean
        Get
            Return IsLicensed() AndAlso tlli.MyLicense.IsDemo
        End Get
    End Property

    Public ReadOnly Property isGracePeriodExpired As Boolean
        Get
            Return Not IsLicensed()
        End Get
    End Property

    ''' <summary>
    ''' Days left of the grace period. A licence carries no end date, so none are counted.
    ''' </summary>
    Public Function GetRemainingPeriod() As Integer
        Return 0
    End Function
End Class
