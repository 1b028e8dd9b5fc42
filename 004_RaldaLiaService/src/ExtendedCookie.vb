Imports WebSocketSharp.Net

''' <summary>
''' Holds a request's cookies with its login state; flags start False, user references Nothing and
''' strings empty, except guid, which starts Nothing.
''' </summary>
Public Class ExtendedCookie

    Public cookie As CookieCollection
    Public rpuser As CookieUser = Nothing
    Public user As csuser = Nothing
    Public isLoggedin As Boolean = False
    Public isAdmin As Boolean = False
    Public remoteEndPoint As String = ""
    Public sessionid As String = ""
    Public guid As String
End Class
''' <summary>
''' Pairs a listener response with the same login fields, minus the cookie collection and guid.
''' </summary>
Public Class DordaTroHttpListnerResponse
    Public httplisenter As WebSocketSharp.Net.HttpListenerResponse

    Public Sub New(httplistener As HttpListenerResponse)
        httplisenter = httplistener
    End Sub

    Public rpuser As CookieUser = Nothing
    Public user As csuser = Nothing
    Public isLoggedin As Boolean = False
    Public isAdmin As Boolean = False
    Public remoteEndPoint As String = ""
    Public sessionid As String = ""

End Class
