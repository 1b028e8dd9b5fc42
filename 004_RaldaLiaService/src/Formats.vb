' Declares event delegate signatures and web mode and theme enums inside the partial Http class,
' plus two plain data holders: one for a cookie's verification flags and login state, one for a
' wave format's length and sample rate.
Imports System.Web
Imports System.Web.HttpUtility
Imports EmberLib.Glow
Imports EmberLib
Imports Newtonsoft.Json
Imports RulesEngine.Models
Imports Newtonsoft.Json.Linq

Partial Public Class Http

    Public Delegate Sub AddNewPlayerEventHandler()
    Public Delegate Sub AxiaUpdateEventHandler()
    Public Delegate Sub DeletePlayerEventHandler(guid As String)
    Public Delegate Sub LuaCallBackEventHandler(Obj As Object, ip As String, length As Integer, port As Integer, data As Byte())
    Public Delegate Sub SaveSettingsEventHandler()

#Region "Enums"
    Public Enum webMode
        old
        [new]
    End Enum

    Public Enum bootstrapTheme
        light
        dark
    End Enum

#End Region

End Class


Public Class CookieUser
    ''' <summary>
    ''' All three checks and isLoggedIn start False, so a new instance counts as unverified and
    ''' logged out until other code sets them.
    ''' </summary>
    Public isPasswordVerified As Boolean = False
    Public isSelectorVerified As Boolean = False
    Public isExpiryDateVerified As Boolean = False

    Public cookie As RPCookie
    Public isLoggedIn As Boolean = False
End Class

Public Class JsonWaveFormat
    Public length As TimeSpan
    Public samplerate As String
End Class
