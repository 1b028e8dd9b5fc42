Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml
Imports LuaEngine
Imports RaldaLiaService
Imports Xunit

''' <summary>
''' RaldaLiaService (004), jobs J30, J34, J35, J36, J38, through the service's own classes. SaveSettings
''' writes Settings.xml beside the service assembly, so the tests that touch it share one collection.
''' </summary>
<Collection("RaldaLiaService")>
Public Class RaldaLiaServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Everything a test creates that must be released is added here; xUnit makes a new instance
    ''' per test and calls Dispose after it, so the list never outlives one test.
    ''' </summary>
    Private ReadOnly disposables As New List(Of IDisposable)
    ''' <summary>
    ''' The same path is the Path element written by SaveSettings and the target of the set lines
    ''' the sync tests expect.
    ''' </summary>
    Private Const PropPath As String = "Routers#1.Destinations#1"

    Public Sub New()
        ' Engine.Logger is shared by every engine, so it is set only when no earlier test has set
        ' it.
        If Engine.Logger Is Nothing Then Engine.Logger = log4net.LogManager.GetLogger("tests")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Items are disposed in the order they were added, so a control protocol's Disconnect runs
        ' before clients added after it are closed.
        disposables.ForEach(Sub(d) d.Dispose())
    End Sub

    Private Function NewService() As RaldaLia
        ' The service gets only a Lua engine and a redundancy server, without ReadSettings, so
        ' nothing is read from disk; only the engine is registered for disposal.
        Dim svc As New RaldaLia With {.luaEngine = New Engine(), .redundantServer = New MivoTec.MivoTecServer()}
        disposables.Add(svc.luaEngine)
        Return svc
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        ' Polls for up to 10000 ms and returns False on timeout, so callers assert on the result
        ' instead of hanging.
        Return SpinWait.SpinUntil(condition, 10000)
    End Function

#Region "J30 control protocol"

    ''' <summary>Starts the control protocol on a free loopback port and returns a client's ask.</summary>
    Private Function StartControl(svc As RaldaLia) As Func(Of String, String)
        ' FreePort returns a port that was free a moment earlier; binding to loopback keeps the
        ' listener off other interfaces.
        svc.ControlProtocol = New ControlProtocol(svc) With {.BindAddress = IPAddress.Loopback, .Port = FreePort()}
        ' Connect starts listening, and Disconnect is registered right after so the listener is
        ' shut when the test ends.
        svc.ControlProtocol.Connect()
        disposables.Add(New DisposeAction(AddressOf svc.ControlProtocol.Disconnect))
        Return ControlClient(svc.ControlProtocol.Port)
    End Function

    ''' <summary>A client of the control port, from local when given, and its ask.</summary>
    Private Function ControlClient(port As Integer, Optional local As IPEndPoint = Nothing) As Func(Of String, String)
        ' With a local endpoint the client binds that address and port before connecting, which
        ' lets two clients share one port number on different loopback addresses.
        Dim client = If(local Is Nothing, New TcpClient(), New TcpClient(local))
        ' ReadLine throws after 5000 ms of silence instead of blocking the test.
        client.ReceiveTimeout = 5000
        client.Connect("127.0.0.1", port)
        disposables.Add(client)
        ' One reader per client is kept across calls, so any bytes it buffered beyond one line are
        ' returned by the next call.
        Dim reader As New StreamReader(client.GetStream())
        ' Sends a command (unless Nothing) and returns the next line; "" sends nothing back.
        Return Function(cmd As String)
                   If cmd IsNot Nothing Then
                       ' A cmd holding vbCrLf sends two commands in one write, while only one
                       ' reply line is read; a SET followed by a GET yields just the GET's answer.
                       Dim b = Text.Encoding.ASCII.GetBytes(cmd & vbCrLf)
                       client.GetStream().Write(b, 0, b.Length)
                   End If
                   ' Returns Nothing once the server has closed the connection.
                   Return reader.ReadLine()
               End Function
    End Function

    Private Function ControlService() As RaldaLia
        Dim svc = NewService()
        ' An in-memory LiteDB database holds the user that LOGIN checks, so no file is created.
        svc.db = New LiteDB.LiteDatabase(New MemoryStream())
        disposables.Add(svc.db)
        ' The password is stored encoded by PasswordHash and LOGIN sends the plain text; J30 logs
        ' in as "Admin" and is accepted.
        svc.db.GetCollection(Of csuser)("users").Insert(New csuser With {.Username = "admin", .Password = PasswordHash.Encode("s3cret")})
        ' Channels 5 and 6 hold priorities 1 and 2; the refusal test asks for priority 2 on
        ' channel 5, which channel 6 already holds.
        svc.luaEngine.AddReceiver(New PathfinderCoreDataChannel With {.Id = 5, .PriorityLevel = 1})
        svc.luaEngine.AddReceiver(New PathfinderCoreDataChannel With {.Id = 6, .PriorityLevel = 2})
        ' Group G1 lists channels 5 and 6, the master and slave that the one-time sync commands
        ' name.
        svc.PFCoreSyncGroups.Add(New PathfinderSyncGroup With {.Name = "G1", .PathfinderCoreClients = New List(Of Short) From {5, 6}})
        Return svc
    End Function

    <Fact>
    Public Sub J30_ControlProtocolOverTcp()
        Dim svc = ControlService()
        Dim ask = StartControl(svc)
        Assert.Equal("USER LOGGED IN", ask("LOGIN Admin s3cret"))
        ' Several names in one GET are answered on one line, comma-separated, in the order asked.
        Dim status = ask("GET SERVERSTATUS,VERSION,SERVERCONTROLMODE,ALTSERVERCONNECTIONSTATUS")
        Assert.Matches("^STATUS SERVERSTATUS=3,VERSION=[0-9.]+,SERVERCONTROLMODE=MANUAL,ALTSERVERCONNECTIONSTATUS=DISCONNECTED$", status)
        ' A SET answers nothing; the GET after it shows its effect.
        Assert.Equal("STATUS SERVERSTATUS=1", ask("SET SERVERSTATUS=1" & vbCrLf & "GET SERVERSTATUS"))
        ' A SET with no value sets SERVERSTATUS to 0.
        Assert.Equal("STATUS SERVERSTATUS=0", ask("SET SERVERSTATUS" & vbCrLf & "GET SERVERSTATUS"))
        Assert.Equal("STATUS SERVERCONTROLMODE=AUTO", ask("SET SERVERCONTROLMODE=AUTO" & vbCrLf & "GET SERVERCONTROLMODE"))
        ' Only LOGGING changed; channel 5 was never enabled, so it reports ENABLED=FALSE and
        ' LOGINSTATUS=NONE.
        Assert.Equal("STATUS PATHFINDERCORECLIENT.5 ENABLED=FALSE,LOGGING=TRUE,LOGINSTATUS=NONE",
                     ask("SET PATHFINDERCORECLIENT.5 LOGGING=TRUE" & vbCrLf & "GET PATHFINDERCORECLIENT.5 ENABLED,LOGGING,LOGINSTATUS"))
        Assert.Equal("STATUS SYNCGROUP.G1 SUBSCRIBED", ask("SUB SYNCGROUP.G1"))
        ' The subscriber hears the group's own status change.
        Assert.Equal("STATUS SYNCGROUP.G1 ENABLED=TRUE", ask("SET SYNCGROUP.G1 ENABLED=TRUE"))
        Assert.Equal("STATUS SYNCGROUP.G1 ENABLED=TRUE,SYNCON=FALSE,INSYNCMEMBERS=NONE", ask("GET SYNCGROUP.G1 ENABLED,SYNCON,INSYNCMEMBERS"))
        ' One SET answers twice: BEGINSYNC now, then ENDSYNC, which ask(Nothing) reads without
        ' sending anything.
        Assert.Equal("STATUS ONETIMESYNC.G1 BEGINSYNC", ask("SET ONETIMESYNC.G1 MASTER=5 SLAVE=6"))
        Assert.Equal("STATUS ONETIMESYNC.G1 ENDSYNC", ask(Nothing))
        Assert.Equal("STATUS SYNCGROUP.G1 UNSUBSCRIBED", ask("UNSUB SYNCGROUP.G1"))
        ' An unknown command is named at the end of the error text.
        Assert.Equal("ERROR IN COMMAND - Message Contains No Valid Controls FOO", ask("FOO"))
        ' Disables the group so nothing it started keeps running after the test.
        svc.PFCoreSyncGroups(0).Enabled = False
    End Sub

    <Fact>
    Public Sub ControlProtocol_RefusesWhatItCannotDo()
        Dim svc = ControlService()
        Dim ask = StartControl(svc)
        ' Without a login SUB, UNSUB and SET are refused with the same text, and a wrong password
        ' gets that text too.
        Assert.Equal("ERROR IN COMMAND - NOT LOGGED IN", ask("SUB SYNCGROUP.G1"))
        Assert.Equal("ERROR IN COMMAND - NOT LOGGED IN", ask("UNSUB SYNCGROUP.G1"))
        Assert.Equal("ERROR IN COMMAND - NOT LOGGED IN", ask("SET SERVERSTATUS=1"))
        Assert.Equal("ERROR IN COMMAND - NOT LOGGED IN", ask("LOGIN admin wrong"))
        ask("LOGIN admin s3cret")
        ' Each client logs in for itself.
        Assert.Equal("ERROR IN COMMAND - NOT LOGGED IN", ControlClient(svc.ControlProtocol.Port)("SUB SYNCGROUP.G1"))
        ' The digit after the error text differs: 2 for an unknown GET target, 5 for a refused
        ' SET, 1 for SUB of an unknown group.
        Assert.Equal("ERROR IN COMMAND2", ask("GET NOTHING"))
        Assert.Equal("ERROR IN COMMAND5", ask("SET NOTHING=1"))
        Assert.Equal("ERROR IN COMMAND1", ask("SUB SYNCGROUP.NOGROUP"))
        Assert.Equal("ERROR IN COMMAND5", ask("SET SYNCGROUP.NOGROUP ENABLED=TRUE"))
        ' A priority another client holds is refused; an unknown master or no slave is refused.
        Assert.Equal("ERROR IN COMMAND5", ask("SET PATHFINDERCORECLIENT.5 PRIORITY=2"))
        Assert.Equal("ERROR IN COMMAND5", ask("SET ONETIMESYNC.G1 MASTER=9 SLAVE=6"))
        ' A master that is also the only slave leaves no slave, so this is refused too.
        Assert.Equal("ERROR IN COMMAND5", ask("SET ONETIMESYNC.G1 MASTER=5 SLAVE=5"))
        ' Ports and addresses are checked before they are taken.
        Assert.Throws(Of ArgumentException)(Sub() svc.ControlProtocol.Port = 0)
        Assert.Throws(Of ArgumentException)(Sub() svc.ControlProtocol.BindAddress = IPAddress.None)
    End Sub

    <Fact>
    Public Sub ControlProtocol_AnswersEachClientItsWholeCommands()
        Dim svc = ControlService()
        Dim ask = StartControl(svc)
        ' A command split over two reads is taken whole.
        Using split As New TcpClient("127.0.0.1", svc.ControlProtocol.Port) With {.ReceiveTimeout = 5000}
            ' The first 10 bytes of a command go out without a line end.
            split.GetStream().Write(Text.Encoding.ASCII.GetBytes("GET SERVER"), 0, 10)
            ' The pause lets the server read the partial line alone, so it must keep it until the
            ' rest arrives.
            Thread.Sleep(300)
            ' Eight bytes, "STATUS" plus CRLF, complete the line "GET SERVERSTATUS".
            split.GetStream().Write(Text.Encoding.ASCII.GetBytes("STATUS" & vbCrLf), 0, 8)
            Assert.Equal("STATUS SERVERSTATUS=3", New StreamReader(split.GetStream()).ReadLine())
        End Using
        ' Of two clients with one port number, the one that asked gets the reply.
        Dim port = FreePort()
        ControlClient(svc.ControlProtocol.Port, New IPEndPoint(IPAddress.Loopback, port))
        Assert.Equal("STATUS SERVERSTATUS=3", ControlClient(svc.ControlProtocol.Port, New IPEndPoint(IPAddress.Parse("127.0.0.2"), port))("GET SERVERSTATUS"))
        ' A new port closes the old port's clients.
        svc.ControlProtocol.Port = FreePort()
        ' The old connection was closed, so ReadLine returns Nothing.
        Assert.Null(ask(Nothing))
        Assert.Equal("STATUS SERVERSTATUS=3", ControlClient(svc.ControlProtocol.Port)("GET SERVERSTATUS"))
    End Sub

#End Region

#Region "J34 save settings"

    ''' <summary>
    ''' SaveSettings writes Settings.xml into this folder, the folder of the service assembly.
    ''' </summary>
    Private Shared ReadOnly ServiceDir As String = Path.GetDirectoryName(GetType(RaldaLia).Assembly.Location)
    ''' <summary>
    ''' The rules file sits beside the assembly, where ReadSettings looks for rules.
    ''' </summary>
    Private Shared ReadOnly RuleFile As String = Path.Combine(ServiceDir, "rules", "savetest.json")
    ''' <summary>
    ''' A one-rule workflow; J34 checks the file still holds exactly this text after a save.
    ''' </summary>
    Private Const SavedRule As String = "[{""WorkflowName"":""savetest"",""Rules"":[{""RuleName"":""r"",""Expression"":""true""}]}]"

    ''' <summary>Runs SaveSettings on a copy of the shipped Settings.xml (changed by edit) and restores it.</summary>
    Private Function SaveOn(svc As RaldaLia, edit As Func(Of String, String)) As XmlDocument
        ' The shipped file is read first so Finally can always write it back.
        Dim file = Path.Combine(ServiceDir, "Settings.xml")
        Dim shipped = IO.File.ReadAllText(file)
        Try
            ' edit maps the shipped text to the text the save starts from; an identity edit saves
            ' over the shipped content itself.
            IO.File.WriteAllText(file, edit(shipped))
            ' The result is loaded from the file before Finally restores it, so the returned
            ' document is what the save wrote.
            svc.SaveSettings()
            Dim xml As New XmlDocument
            xml.Load(file)
            Return xml
        Finally
            ' Runs even when the save or the load throws, so later tests read the shipped file
            ' again.
            IO.File.WriteAllText(file, shipped)
        End Try
    End Function

    ''' <summary>The service as it reads the Settings.xml and rules/savetest.json beside its assembly, then changed.</summary>
    Private Function SettingsService() As RaldaLia
        ' Creates the rules folder when it is missing before the rule file is written.
        Directory.CreateDirectory(Path.GetDirectoryName(RuleFile))
        IO.File.WriteAllText(RuleFile, SavedRule)
        disposables.Add(New DisposeAction(Sub() IO.File.Delete(RuleFile)))
        Dim svc As New RaldaLia
        ' Reads the shipped Settings.xml and the rule the way the service does at start.
        svc.ReadSettings(ServiceDir)
        ' ReadSettings starts a web server; stopping it frees its port before a new Http object
        ' replaces it.
        svc.http.Stop()
        disposables.Add(svc.luaEngine)
        ' Values the save must write: J34 expects 10200, webMode new as 1, and logging as True.
        svc.TCPControlPort = 10200
        svc.http = New Http With {.webuiMode = Http.webMode.[new], .LoggingEnabled = True}
        Dim group As New EmailGroup("ops", "")
        group.Add("ops@example.com")
        svc.mailsettings.emailGroups.Add(group)
        svc.luaEngine.AddReceiver(New UdpRxDataChannel With {.Id = 3, .Name = "udp", .Port = 5000})
        ' The InitMsg ends in a tab, which J34 expects saved as the two characters \t.
        svc.luaEngine.AddReceiver(New TcpRxClientDataChannel With {.Id = 2, .Name = "tcp", .IPAddress = IPAddress.Loopback, .Port = 5001, .InitMsg = "hi" & vbTab})
        ' Clients 3 and 4 give the two PathfinderCoreInstance elements that J34 counts.
        Dim sync As New PathfinderSyncGroup With {.Name = "G", .PathfinderCoreClients = New List(Of Short) From {3, 4}}
        sync.Properties.Add(New PathfinderSyncGroupProperty With {.PropertyPath = PropPath, .PropertyValues = "Source"})
        svc.PFCoreSyncGroups.Add(sync)
        Return svc
    End Function

    <Fact>
    Public Sub J34_SaveSettingsWritesSettingsXmlAndRules()
        Dim xml = SaveOn(SettingsService(), Function(s) s)
        Dim g = xml.SelectSingleNode("/configuration/globalSettings")
        Assert.Equal("10200", g("tcpControl").InnerText)
        Assert.Equal("1", g("webMode").InnerText)
        Assert.Equal("True", g("webApiLogging").InnerText)
        ' The element name "addresss" is the one the saved file uses.
        Assert.Equal("ops@example.com", g.SelectSingleNode("mailGroups/mailGroup[name='ops']/addresss/address").InnerText)
        Assert.Equal("5000", g.SelectSingleNode("UDPReceivers/UDPReceiver[Name='udp']/Port").InnerText)
        Assert.Equal("hi\t", g.SelectSingleNode("TCPClientReceivers/TCPClientReceiver[Name='tcp']/InitMsg").InnerText)
        Assert.Equal("Source", g.SelectSingleNode("PathfinderCoreSyncGroups/PathfinderCoreSyncGroup[Name='G']/Properties/Property[Path='" & PropPath & "']/Value").InnerText)
        Assert.Equal(2, g.SelectNodes("PathfinderCoreSyncGroups/PathfinderCoreSyncGroup/PathfinderCoreInstances/PathfinderCoreInstance").Count)
        Assert.Equal("127.0.0.1", g.SelectSingleNode("Redundancy/RemoteClient/Address").InnerText)
        ' Unlicensed, no workflow was loaded: the save wrote nothing to rules and left the file there as it was.
        Assert.Equal({RuleFile}, Directory.GetFiles(Path.GetDirectoryName(RuleFile)))
        Assert.Equal(SavedRule, IO.File.ReadAllText(RuleFile))
    End Sub

    <Fact>
    Public Sub SaveSettings_CreatesOptionalElementsAndStopsOnMissingOnes()
        ' The backreference makes each closing tag match its own opening tag; removing both
        ' elements shows the save adds them back, as 8080 and False.
        Dim xml = SaveOn(SettingsService(), Function(s) Regex.Replace(s, "<(webPort|useSSL)>.*</\1>", ""))
        Assert.Equal("8080", xml.SelectSingleNode("/configuration/globalSettings/webPort").InnerText)
        Assert.Equal("False", xml.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText)
        ' A required mail element missing stops the save before anything is written.
        Dim file = Path.Combine(ServiceDir, "Settings.xml")
        Dim shipped = IO.File.ReadAllText(file)
        ' Removing mailServer from the shipped text makes the save fail.
        Dim broken = shipped.Replace("<mailServer>127.0.0.1</mailServer>", "")
        Try
            IO.File.WriteAllText(file, broken)
            ' The save throws NullReferenceException, and the file still holds the broken text, so
            ' it was not rewritten before the failure.
            Assert.Throws(Of NullReferenceException)(Sub() SettingsService().SaveSettings())
            Assert.Equal(broken, IO.File.ReadAllText(file))
        Finally
            IO.File.WriteAllText(file, shipped)
        End Try
        ' With no web server, the stored web settings are kept.
        Dim noWeb = SettingsService()
        ' With no web server, webApiLogging keeps the stored False rather than the True that
        ' SettingsService set.
        noWeb.http = Nothing
        Assert.Equal("False", SaveOn(noWeb, Function(s) s).SelectSingleNode("/configuration/globalSettings/webApiLogging").InnerText)
    End Sub

#End Region

#Region "J35 sync groups"

    ''' <summary>
    ''' Group "G" syncing Source of PropPath between two Pathfinder Core stand-ins holding 1 and 2;
    ''' the set lines each stand-in receives go to its queue in sets.
    ''' </summary>
    Private Function SyncingService(a As PathfinderCoreServer, b As PathfinderCoreServer, sets As Dictionary(Of PathfinderCoreServer, Collections.Concurrent.ConcurrentQueue(Of String))) As PathfinderSyncGroup
        Dim svc = NewService()
        ' SettleTimeSecs of 1 keeps the waits short; clients 1 and 2 are the channel ids given
        ' below.
        Dim group As New PathfinderSyncGroup With {.Name = "G", .SettleTimeSecs = 1, .PathfinderCoreClients = New List(Of Short) From {1, 2}}
        svc.PFCoreSyncGroups.Add(group)
        ' Disabling the group at test end stops its work before the channels are disposed.
        disposables.Add(New DisposeAction(Sub() group.Enabled = False))
        ' b is given 2 before any channel connects, so the two instances start with different
        ' values.
        b.Set(PropPath, "Source", "2")
        For Each core In {a, b}
            Dim queue As New Collections.Concurrent.ConcurrentQueue(Of String)
            sets(core) = queue
            ' Only lines starting "set " are queued, so each queue holds just the set commands
            ' that server received.
            AddHandler core.Received, Sub(line) If line.StartsWith("set ") Then queue.Enqueue(line)
            ' Server a becomes channel 1 and b channel 2, matching the group's client list.
            Dim pf As New PathfinderCoreDataChannel With {.Id = If(core Is a, 1, 2), .IPAddress = IPAddress.Loopback, .Port = core.Port, .Username = "u", .Password = "p"}
            svc.luaEngine.AddReceiver(pf)
            disposables.Add(pf)
            ' Each channel's UpdateSyncGroups event is passed to the service together with the
            ' channel that raised it.
            AddHandler pf.UpdateSyncGroups, Sub(s, e) svc.HandleSyncGroupUpdate(pf, e)
            pf.Enabled = True
        Next
        group.Enabled = True
        ' True the first time, then False for the same path and property, so a duplicate is not
        ' added.
        Assert.True(svc.AddSyncGroupProperty("G", PropPath, "Source"))
        Assert.False(svc.AddSyncGroupProperty("G", PropPath, "Source"))
        ' PfCoreInstanceValues is indexed by channel id.
        Dim values = group.Properties(0).PfCoreInstanceValues
        ' Returns only after the group is syncing and both first values have been read; the assert
        ' fails after 10 s otherwise.
        Assert.True(WaitFor(Function() group.Syncing AndAlso values(1).PropertyValue = "1" AndAlso values(2).PropertyValue = "2"))
        Return group
    End Function

    <Fact>
    Public Sub J35_SyncGroupSetsAChangeOnTheOtherInstances()
        Dim sets As New Dictionary(Of PathfinderCoreServer, Collections.Concurrent.ConcurrentQueue(Of String))
        Using a As New PathfinderCoreServer(IPAddress.Loopback, 0), b As New PathfinderCoreServer(IPAddress.Loopback, 0)
            Dim group = SyncingService(a, b, sets)
            ' First reads are stored only: the group is out of sync and nothing was set.
            Assert.False(group.InSync)
            ' The first values were stored without any set going out to either side.
            Assert.True(sets(a).IsEmpty AndAlso sets(b).IsEmpty)
            a.Set(PropPath, "Source", "7")
            Assert.True(WaitFor(Function() group.InSync))
            ' Single also proves exactly one set reached b; it carries the new value and the
            ' $SETID=DM tag.
            Assert.StartsWith("set " & PropPath & " Source=7 $SETID=DM", sets(b).Single())
            ' The echo of our own set went no further.
            Assert.True(sets(a).IsEmpty)
        End Using
    End Sub

    <Fact>
    Public Sub SyncGroup_QuotesValuesAndStoresOnlyEchoesAndReadOnlyInstances()
        Dim sets As New Dictionary(Of PathfinderCoreServer, Collections.Concurrent.ConcurrentQueue(Of String))
        Using a As New PathfinderCoreServer(IPAddress.Loopback, 0), b As New PathfinderCoreServer(IPAddress.Loopback, 0)
            Dim group = SyncingService(a, b, sets)
            Dim values = group.Properties(0).PfCoreInstanceValues
            ' A change carrying $SETID=DM is stored but not forwarded.
            a.Set(PropPath, "Source", "3", "$SETID=DM")
            ' Instance 2 is made read-only, so its next change is stored and not sent to a.
            values(2).readOnly = True
            b.Set(PropPath, "Source", "4")
            Assert.True(WaitFor(Function() values(1).PropertyValue = "3" AndAlso values(2).PropertyValue = "4"))
            ' Neither change produced a set on either side.
            Assert.True(sets(a).IsEmpty AndAlso sets(b).IsEmpty)
            ' A value with a space is quoted in the set.
            a.Set(PropPath, "Source", "x y")
            Assert.True(WaitFor(Function() group.InSync))
            Assert.StartsWith("set " & PropPath & " Source=""x y"" $SETID=DM", sets(b).Single())
        End Using
    End Sub

#End Region

    ''' <summary>A rule that would answer PING on the TCP client receiver it came from, read as the service reads rules.</summary>
    <Fact>
    Public Sub J36_UnlicensedServiceRunsNoRuleOnReceivedData()
        ' A unique temp folder keeps this service's settings apart from the shipped ones.
        Dim dir = Path.Combine(Path.GetTempPath(), "raldalia-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "rules"))
        ' Port 0 lets the system pick the port the TCP client receiver connects to.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Minimal settings: a free web port and one enabled TCP client receiver, Id 2, aimed at
        ' the listener.
        Dim settings = <configuration><globalSettings><webPort><%= FreePort() %></webPort><TCPClientReceivers><TCPClientReceiver><Enabled>True</Enabled><Id>2</Id>
                           <Port><%= CType(listener.LocalEndpoint, IPEndPoint).Port %></Port></TCPClientReceiver></TCPClientReceivers></globalSettings></configuration>
        settings.Save(Path.Combine(dir, "Settings.xml"))
        ' A rule matching data that starts with PING, with PONG as its success event.
        IO.File.WriteAllText(Path.Combine(dir, "rules", "echo.json"), "[{""WorkflowName"":""echo"",""Rules"":[{""RuleName"":""ping"",""Expression"":""data.StartsWith(\""PING\"")"",""SuccessEvent"":""PONG""}]}]")
        Dim svc As New RaldaLia
        svc.ReadSettings(dir)
        disposables.Add(svc.luaEngine)
        disposables.Add(New DisposeAction(AddressOf svc.http.Stop))
        ' The folder is deleted right after reading, so whatever the service uses later is already
        ' in memory.
        Directory.Delete(dir, True)
        Assert.Equal(0, svc.GlobalRulesCounter)
        Using peer = listener.AcceptTcpClient()
            ' The listener is stopped once the receiver's one connection has been accepted.
            listener.Stop()
            peer.GetStream().Write(Text.Encoding.ASCII.GetBytes("PING"), 0, 4)
            ' Poll waits 2,000,000 microseconds, 2 seconds; False means no data came back on the
            ' channel.
            Assert.False(peer.Client.Poll(2000000, SelectMode.SelectRead), "no reply on the channel")
        End Using
    End Sub

    <Fact>
    Public Sub J38_PasswordHashRoundTrip()
        ' The non-ASCII text checks the round trip keeps characters beyond ASCII.
        Dim stored = PasswordHash.Encode("s3cret pässwörd")
        Assert.NotEqual("s3cret pässwörd", stored)
        Assert.Equal("s3cret pässwörd", PasswordHash.Decode(stored))
        ' Text that is no stored password decodes to nothing.
        Assert.Equal("", PasswordHash.Decode("not a hash"))
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose; the port is read and released for the caller to bind.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Wraps any action as IDisposable so cleanup steps go into disposables alongside real objects.
    ''' </summary>
    Private Class DisposeAction
        Implements IDisposable
        Private ReadOnly action As Action
        Public Sub New(action As Action)
            Me.action = action
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            action()
        End Sub
    End Class

End Class
