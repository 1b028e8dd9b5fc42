''' <summary>
''' A record of cookie data: username, password hash, selector hash, session id, refresh token,
''' group and expiry, each behind a property that only reads or writes its backing field. String
''' fields other than the refresh token start empty, so unset values read back as "" rather than
''' Nothing, while RefreshToken starts Nothing. Expiry is kept as text under the property name
''' Expirey, and isExpired is a separate flag that nothing here keeps in step with it. Read defaults
''' to True and Write to False.
''' </summary>
Public Class RPCookie
    Private _Id As Integer
    Private _username As String = ""
    Private _passwordhash As String = ""
    Private _selector_hash As String = ""
    Private _isExpired As Boolean = False
    Private _Expiry As String = ""
    Private _session_id As String = ""
    Private _adGroup As String = ""
    Private _RefreshToken As String

    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property


    Public Property RefreshToken As String
        Get
            Return _RefreshToken
        End Get
        Set(value As String)
            _RefreshToken = value
        End Set
    End Property
    Public Property Read As Boolean = True
    Public Property Write As Boolean = False


    ''' <summary>
    ''' Text here, unlike the Boolean adGroup on csuser.
    ''' </summary>
    Public Property adGroup As String
        Get
            Return _adGroup
        End Get
        Set(value As String)
            _adGroup = value
        End Set
    End Property

    Public Property Username As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property

    Public Property PasswordHash As String
        Get
            Return _passwordhash
        End Get
        Set(value As String)
            _passwordhash = value
        End Set
    End Property
    Public Property SelectorHash As String
        Get
            Return _selector_hash
        End Get
        Set(value As String)
            _selector_hash = value
        End Set
    End Property
    Public Property isExpired As Boolean
        Get
            Return _isExpired
        End Get
        Set(value As Boolean)
            _isExpired = value
        End Set
    End Property
    Public Property Expirey As String
        Get
            Return _Expiry
        End Get
        Set(value As String)
            _Expiry = value
        End Set
    End Property
    Public Property SessionID As String
        Get
            Return _session_id
        End Get
        Set(value As String)
            _session_id = value
        End Set
    End Property


End Class
