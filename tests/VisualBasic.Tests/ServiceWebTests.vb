Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports LuaEngine
Imports Newtonsoft.Json.Linq
Imports RaldaLiaService
Imports Xunit

''' <summary>
''' RaldaLiaService's web server (J31, J32, J33): a RaldaLia read from a Settings.xml of the test's
''' own and its web server started as OnStart does, talked to over HTTP and websockets. SaveSettings
''' (J33) writes Settings.xml beside the service assembly, so these share the service's collection.
''' </summary>
<Collection("RaldaLiaService")>
Public Class ServiceWebTests
    Implements IDisposable

    ''' <summary>
    ''' Pathfinder Core property path used by J33 in the websocket requests it sends and in matching
    ''' the "get" and "sub" commands the service sends on to the core server.
    ''' </summary>
    Private Const PropPath As String = "Routers#1.Destinations#1"
    ''' <summary>
    ''' A fresh, uniquely named temp directory for each test instance holds that test's own
    ''' Settings.xml and LiteDB file; Dispose deletes it recursively.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "raldalia-web-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly svc As New RaldaLia
    ''' <summary>
    ''' Port 0 lets the OS choose a free port, which is then written into the Pathfinder Core
    ''' instance of the settings.
    ''' </summary>
    Private ReadOnly core As New PathfinderCoreServer(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Every line the core server receives is queued here, so a test can wait with Take for a
    ''' command the service sent it.
    ''' </summary>
    Private ReadOnly coreLines As New BlockingCollection(Of String)
    ''' <summary>
    ''' The service's Axia receiver connects to this listener; J32 accepts that connection and
    ''' writes a line down it.
    ''' </summary>
    Private ReadOnly axia As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Websocket clients opened through OpenSocket, closed first in Dispose while the web server
    ''' still runs.
    ''' </summary>
    Private ReadOnly sockets As New List(Of IDisposable)
    Private ReadOnly url As String

    ''' <summary>
    ''' Settings with a UDP receiver, a Pathfinder Core instance (Id 3, the stand-in), sync group "G"
    ''' of that instance and an Axia receiver (to axia); user "admin" with password "s3+c&t" in "users".
    ''' </summary>
    Public Sub New()
        ' The engine's logger is shared, so it is set only when no earlier test has set it.
        If Engine.Logger Is Nothing Then Engine.Logger = log4net.LogManager.GetLogger("tests")
        AddHandler core.Received, Sub(line) coreLines.Add(line)
        axia.Start()
        ' Binding a listener to port 0 and stopping it at once frees a port for the web server,
        ' which is later started on it through webPort.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        url = "127.0.0.1:" & port
        Directory.CreateDirectory(dir)
        Dim settings = <configuration><globalSettings>
                           <webPort><%= port %></webPort><useAxia>True</useAxia>
                           <AxiaReceivers><AxiaReceiver><Id>4</Id><Port><%= CType(axia.LocalEndpoint, IPEndPoint).Port %></Port></AxiaReceiver></AxiaReceivers>
                           <UDPReceivers><UDPReceiver><Id>1</Id><Name>udp in</Name><Port>0</Port></UDPReceiver></UDPReceivers>
                           <PathfinderCoreInstances><PathfinderCore><Enabled>True</Enabled><Id>3</Id><Name>core</Name><Address>127.0.0.1</Address>
                               <Port><%= core.Port %></Port><Username>u</Username><Password>p</Password></PathfinderCore></PathfinderCoreInstances>
                           <PathfinderCoreSyncGroups><PathfinderCoreSyncGroup><Name>G</Name>
                               <PathfinderCoreInstances><PathfinderCoreInstance>3</PathfinderCoreInstance></PathfinderCoreInstances>
                           </PathfinderCoreSyncGroup></PathfinderCoreSyncGroups>
                       </globalSettings></configuration>
        settings.Save(Path.Combine(dir, "Settings.xml"))
        ' The database lives in the temp directory; the users collection is filled only after
        ' ReadSettings has run.
        svc.db = New LiteDB.LiteDatabase(Path.Combine(dir, RaldaLia.DatabaseFileName))
        svc.ReadSettings(dir)
        ' The password is stored through PasswordHash.Encode; forms post it URL-encoded as
        ' s3%2Bc%26t, because a bare '+' would decode as a space and '&' would start a new field.
        svc.db.GetCollection(Of csuser)("users").Insert(New csuser With {.Username = "admin", .Password = PasswordHash.Encode("s3+c&t"), .isAdmin = True})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sockets.ForEach(Sub(s) s.Dispose())
        ' Only receivers that implement IDisposable are disposed; the null-conditional call skips
        ' the rest.
        svc.luaEngine.GetReceivers.ForEach(Sub(rx) TryCast(rx, IDisposable)?.Dispose())
        svc.luaEngine.Dispose()
        svc.http.Stop()
        svc.redundantServer.Dispose()
        svc.db.Dispose()
        core.Dispose()
        axia.Stop()
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>A GET (or, with form, a POST) with the session cookie if given: the status, the page and the session it set.</summary>
    Private Function Fetch(path As String, Optional form As String = Nothing, Optional session As String = Nothing) As (Status As Integer, Body As String, Session As String)
        Dim request = CType(WebRequest.Create("http://" & url & path), HttpWebRequest)
        ' The session travels as a hand-written JSESSIONID cookie, since the request has no cookie
        ' container.
        If session IsNot Nothing Then request.Headers.Add("Cookie", "JSESSIONID=" & session)
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            ' Closing the writer ends the request body before GetResponse sends the request.
            Using w As New StreamWriter(request.GetRequestStream())
                w.Write(form)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            ' The value stops at ';' or ',' because several Set-Cookie headers may be joined with
            ' commas; with no header the session is Nothing.
            Dim cookie = Regex.Match(If(response.Headers("Set-Cookie"), ""), "JSESSIONID=([^;,]+)")
            Return (CInt(response.StatusCode), reader.ReadToEnd(), If(cookie.Success, cookie.Groups(1).Value, Nothing))
        End Using
    End Function

    Private Function Login() As String
        ' A correct login posted to "/" sets a new session, which is returned.
        Return Fetch("/", "member_name=admin&member_password=s3%2Bc%26t").Session
    End Function

    ''' <summary>A websocket client on path whose messages Await takes.</summary>
    Private Class WsClient
        Implements IDisposable
        Public ReadOnly Socket As WebSocketSharp.WebSocket
        Private ReadOnly messages As New BlockingCollection(Of String)
        Public Sub New(url As String)
            Socket = New WebSocketSharp.WebSocket(url)
            ' Messages arrive on the websocket library's own thread and are queued until Await
            ' consumes them.
            AddHandler Socket.OnMessage, Sub(s, e) messages.Add(e.Data)
            Socket.Connect()
        End Sub
        ''' <summary>The first message (within 10 s) that match accepts, or Nothing.</summary>
        Public Function Await(match As Func(Of String, Boolean)) As String
            Return Take(messages, match)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            Socket.Close()
        End Sub
    End Class

    ''' <summary>
    ''' One 10 s deadline covers every wait, and messages that do not match are dropped for good.
    ''' For example, after 4 s of non-matches the next wait is about 6000 ms. Math.Max keeps the
    ''' timeout from going negative, so once the deadline passes an empty queue returns Nothing at
    ''' once.
    ''' </summary>
    Private Shared Function Take(queue As BlockingCollection(Of String), match As Func(Of String, Boolean)) As String
        Dim until = DateTime.Now.AddSeconds(10)
        Dim item As String = Nothing
        Do While queue.TryTake(item, Math.Max(0, CInt((until - DateTime.Now).TotalMilliseconds)))
            If match(item) Then Return item
        Loop
        Return Nothing
    End Function

    Private Function OpenSocket(path As String) As WsClient
        ' Registered so that Dispose closes it.
        Dim ws As New WsClient("ws://" & url & path)
        sockets.Add(ws)
        Return ws
    End Function

    <Fact>
    Public Sub J31_LoginGivesASessionThatOpensTheIndexPage()
        ' Without a session, "/" gives the login form.
        Assert.Contains("<form id=""frmLogin""", Fetch("/").Body)
        Dim wrong = Fetch("/", "member_name=admin&member_password=nope")
        Assert.Contains("<div id=""error-message"">Error Wrong Password</div>", wrong.Body)
        Assert.Null(wrong.Session)
        Dim ok = Fetch("/", "member_name=admin&member_password=s3%2Bc%26t")
        Assert.NotNull(ok.Session)
        ' The index page's title is the host's name.
        Dim index = "<title>" & Dns.GetHostName() & "</title>"
        Assert.Contains(index, ok.Body)
        Assert.Contains(index, Fetch("/", session:=ok.Session).Body)
        ' A new login ends the user's earlier session.
        Dim again = Login()
        Assert.Contains("frmLogin", Fetch("/", session:=ok.Session).Body)
        Assert.Contains(index, Fetch("/", session:=again).Body)
        ' Expiring the user's sessions ends every one of them.
        svc.http.expireSessionfromUser("admin")
        Assert.Contains("frmLogin", Fetch("/", session:=again).Body)
        ' A session whose user is gone still opens the index page, as no admin.
        Dim orphan = Login()
        ' Removing every user leaves the earlier session pointing at no user.
        svc.db.GetCollection(Of csuser)("users").DeleteMany(Function(u) True)
        Assert.Contains(index, Fetch("/", session:=orphan).Body)
    End Sub

    <Fact>
    Public Sub Web_WithoutALiveSessionGivesTheLoginPage()
        Assert.Contains("frmLogin", Fetch("/settings").Body)
        Assert.Contains("frmLogin", Fetch("/", session:="unknown").Body)
        ' A session past its expiry is marked expired and opens nothing.
        Dim cookies = svc.db.GetCollection(Of RPCookie)("cookies")
        ' A session that expired one minute ago, with Expirey in the "dd-MM-yyyy HH:mm:ss" text
        ' form.
        cookies.Insert(New RPCookie With {.Username = "admin", .SessionID = "old", .Expirey = DateTime.Now.AddMinutes(-1).ToString("dd-MM-yyyy HH:mm:ss")})
        Assert.Contains("frmLogin", Fetch("/logs", session:="old").Body)
        Assert.True(cookies.FindOne(Function(x) x.SessionID.Equals("old")).isExpired)
        ' With a session, a page that is not in the resources is not found.
        Dim missing = Fetch("/none.js", session:=Login())
        Assert.Equal(404, missing.Status)
        ' The answer to a preflight request.
        Dim options As New MemoryStream()
        ' The writer's NewLine is CRLF, matching the line breaks the assertion expects; disposing
        ' it flushes everything into the stream before it is read.
        Using w As New StreamWriter(options) With {.NewLine = vbCrLf}
            svc.http.SendOptionsHeader(w)
        End Using
        Assert.StartsWith("HTTP/1.1 204 No Content" & vbCrLf & "Allow: OPTIONS, GET, DELETE, POST" & vbCrLf & "x-ec-custom-error: 1", Text.Encoding.UTF8.GetString(options.ToArray()))
    End Sub

    <Fact>
    Public Sub J32_SettingsLogsLicenceAndWebsocketBroadcasts()
        Dim session = Login()
        ' /settings answers a JSON array of one-property objects, keyed here by each property's
        ' name with its value as JSON text; a repeated name would make ToDictionary throw.
        Dim settings = JArray.Parse(Fetch("/settings", session:=session).Body).Cast(Of JObject).ToDictionary(Function(o) o.Properties.First.Name, Function(o) o.Properties.First.Value.ToString)
        Assert.Contains("udp in", settings("luaDataReceivers"))
        ' The test's settings give no redundancy port, yet 10000 is reported.
        Assert.Contains("""BindPort"": 10000", settings("redundancy"))
        Assert.Contains("""ConnectedClients""", settings("ControlProtocol"))
        Assert.Equal("null", settings("licence"))
        Assert.Contains("Not License", Fetch("/licence", session:=session).Body)
        Assert.Equal("Logs", CType(JArray.Parse(Fetch("/logs", session:=session).Body)(0), JObject).Properties.First.Name)

        Dim ws = OpenSocket("/")
        ' The first broadcast summary lists the UDP receiver as a UDP Server.
        Assert.NotNull(ws.Await(Function(m) m.Contains("dataReceiverSummary") AndAlso m.Contains("UDP Server")))
        ' axiamsgon signs this session up for Axia lines; debugmsgon is answered with "Websocket
        ' Debug ON".
        ws.Socket.Send("{""control"":""axiamsgon""}")
        ws.Socket.Send("{""control"":""debugmsgon""}")
        Assert.NotNull(ws.Await(Function(m) m = "Websocket Debug ON"))
        Assert.NotNull(ws.Await(Function(m) m.Contains("""ServiceUptime""")))
        ' An Axia line goes only to the sessions that asked; the node's close after it goes to all.
        Dim other = OpenSocket("/")
        Using node = axia.AcceptTcpClient()
            ' 13 bytes: the 11 characters of the line plus CRLF. Leaving the Using closes the
            ' node's connection, which triggers the broadcast checked below.
            node.GetStream().Write(Text.Encoding.ASCII.GetBytes("GPO 2 lhhhh" & vbCrLf), 0, 13)
        End Using
        Assert.NotNull(ws.Await(Function(m) m.Contains("GPO 2 lhhhh")))
        ' The second client's wait accepts either message, so the assertion fails if the Axia line
        ' reaches it before the close message.
        Assert.Contains("tcpclientdatareceiver", other.Await(Function(m) m.Contains("GPO 2 lhhhh") OrElse m.Contains("tcpclientdatareceiver")))
    End Sub

    <Fact>
    Public Sub J33_PfCoreSocketBrowsesAndAddsASyncGroupProperty()
        Dim ws = OpenSocket("/pfCoreClient")
        ' Subscribes this socket to the Pathfinder Core instance with Id 3.
        ws.Socket.Send("{""pfCoreID"": 3}")
        Assert.NotNull(ws.Await(Function(m) m.Contains("Subscribed to DataReceiver 3")))
        ws.Socket.Send("{""TreeNode"": """ & PropPath & """}")
        ' The browse request must reach the core server as a one-level get.
        Assert.NotNull(Take(coreLines, Function(l) l.StartsWith("get " & PropPath & " $MAX_DEPTH=1")))
        ' The core server's reply, naming Studio A, is passed on to the websocket.
        Assert.NotNull(ws.Await(Function(m) m.Contains("Studio A")))
        Dim file = Path.Combine(Path.GetDirectoryName(GetType(RaldaLia).Assembly.Location), "Settings.xml")
        ' The Settings.xml beside the service assembly is read first, so the Finally block can put
        ' it back after SaveSettings overwrites it.
        Dim shipped = IO.File.ReadAllText(file)
        Try
            ' Subscribing with SyncGroup "G" also adds the property to that group and saves the
            ' settings.
            ws.Socket.Send("{""SubProperty"": """ & PropPath & " Source"", ""SyncGroup"": ""G""}")
            Assert.NotNull(ws.Await(Function(m) m.Contains("Subscribed to Property " & PropPath & " Source")))
            Assert.NotNull(Take(coreLines, Function(l) l.StartsWith("sub " & PropPath & " Source")))
            Dim saved = Xml.Linq.XDocument.Load(file)
            ' The saved group property's Value is "Source", the last word of the subscribed path.
            Assert.Equal("Source", saved.Root.<globalSettings>.<PathfinderCoreSyncGroups>.<PathfinderCoreSyncGroup>.<Properties>.<Property>.<Value>.Value)
        Finally
            ' Restored even when an assertion fails, so other tests in the collection see the
            ' original file.
            IO.File.WriteAllText(file, shipped)
        End Try
    End Sub

End Class
