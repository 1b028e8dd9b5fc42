Imports System.Runtime.InteropServices
Imports System.Web
Imports EmberLib.Glow.FieldIdentifiers.Functional
Imports EmberLib.Glow.FieldIdentifiers.Numerical
Imports System.IO.Ports
Imports LiteDB
Imports LuaEngine.Scripting
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports log4net
Imports log4net.Appender
Imports log4net.Config
Imports log4net.Repository.Hierarchy
Imports System.Net.Sockets
Imports System.Timers
Imports System.Security.Cryptography

Public Class Email
End Class


''' <summary>
''' The message is fully built in the constructor; auth, username and password are not set by it and
''' keep their defaults.
''' </summary>
Public Class EmailMessage
    Public server As String = ""
    Public port As String = ""
    Public auth As Boolean = False
    Public username As String = ""
    Public password As String = ""
    Public msg As New MimeKit.MimeMessage
    Public mailfrom As String = ""

    Public Sub New(server As String,
                   port As String,
                   sendto As List(Of String),
                   sendfrom As String,
                   body As String,
                   subject As String)
        mailfrom = sendfrom
        Me.server = server
        Me.port = port

        ' Create a message builder
        Dim builder = New MimeKit.BodyBuilder With {
            .HtmlBody = body
        }
        ' Only an HTML part is produced, since the builder gets no plain-text body.
        msg.Body = builder.ToMessageBody()

        msg.Subject = subject
        ' The sender shows the fixed display name with the given address, which mailfrom also
        ' keeps.
        msg.From.Add(New MimeKit.MailboxAddress("RaldaLia Service", sendfrom))

        ' Each recipient goes into To with an empty display name; an empty list adds none, and a
        ' Nothing list throws on Count.
        For x As Integer = 0 To sendto.Count - 1
            msg.To.Add(New MimeKit.MailboxAddress("", sendto(x)))
        Next

    End Sub


End Class
Public Class EmailGroup
    Public groupname As String = ""
    Public address As New List(Of String)
    Public _guid As String
    Public Sub New(groupname As String, _guid As String)
        ' VB treats Nothing as equal to "", so both Nothing and "" get a fresh GUID, while any
        ' other value, such as a stored group's id, is kept.
        If _guid = "" Then
            Me._guid = Guid.NewGuid().ToString
        Else
            Me._guid = _guid
        End If
        Me.groupname = groupname
    End Sub

    ''' <summary>
    ''' Appends in order; duplicates are not filtered.
    ''' </summary>
    Public Sub Add(address As String)
        Me.address.Add(address)
    End Sub

End Class
Public Class EmailServerSettings
    Public server As String = ""
    Public port As String = ""
    Public auth As Boolean = False
    Public user As String = ""
    Public pass As String = ""
    Public mailfrom As String = ""
    Public sendAudio As Boolean = False

End Class
''' <summary>
''' Both fields start as Nothing and must be assigned before use.
''' </summary>
Public Class EmailSettings
    Public emailGroups As List(Of EmailGroup)
    Public Server As EmailServerSettings
End Class
