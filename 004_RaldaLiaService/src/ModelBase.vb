''' <summary>
''' Plain data holders for site users, API clients and SSL certificates, with no behaviour and no
''' links between the three types. Each instance gets a new GUID string in _guid when constructed,
''' which lasts until something assigns the property, and Id starts at zero. Passwords and secrets
''' live in private fields behind pass-through properties that store and return values unchanged,
''' with no hashing or checks. A new csuser is not admin, not a directory user and not a group.
''' </summary>
Public Class csuser
    Private _username As String
    Private _password As String

    Public Property _guid As String = Guid.NewGuid().ToString
    Public Property Id As Integer
    Public Sub New()
    End Sub
    Public Property Username() As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property
    Public Property isAdmin As Boolean = False
    Public Property adUser As Boolean = False
    Public Property players As String
    Public Property adGroup As Boolean = False
End Class

''' <summary>
''' API client credentials; a new client may read but not write until Write is set.
''' </summary>
Public Class apiuser
    Private _clientid As String
    Private _secret As String

    Public Property _guid As String = Guid.NewGuid().ToString
    Public Property Id As Integer
    Public Sub New()
    End Sub
    Public Property ClientID() As String
        Get
            Return _clientid
        End Get
        Set(ByVal value As String)
            _clientid = value
        End Set
    End Property
    Public Property Secret() As String
        Get
            Return _secret
        End Get
        Set(ByVal value As String)
            _secret = value
        End Set
    End Property
    Public Property Read As Boolean = True
    Public Property Write As Boolean = False
End Class

''' <summary>
''' Certificate details with the file name and password needed to open it; a new entry starts
''' inactive.
''' </summary>
Public Class sslcertificates
    Private _filename As String
    Private _password As String
    Public Property _guid As String = Guid.NewGuid().ToString
    Public Property Id As Integer
    Public Property CommonName As String
    Public Property Organization As String
    Public Property Issuer As String
    Public Property IssueDate As DateTime
    Public Property ExpirationDate As DateTime
    Public Property KeyUsage As String
    Public Property EncryptionStrength As Integer
    Public Property SignatureAlgorithm As String
    Public Property SerialNumber As String
    Public Property Status As String
    Public Property isActive As Boolean = False


    Public Property Filename() As String
        Get
            Return _filename
        End Get
        Set(ByVal value As String)
            _filename = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property
End Class
