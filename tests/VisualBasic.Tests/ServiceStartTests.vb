Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports LuaEngine
Imports RaldaLiaService
Imports Xunit

''' <summary>
''' RaldaLiaService's start and stop (J29) and e-mail from its scripts (J37): the service runs under
''' mono-service on a temp copy of its build output with its own Settings.xml and scripts in its
''' database. Then the branches of the settings reading, in process.
''' </summary>
<Collection("RaldaLiaService")>
Public Class ServiceStartTests

    ''' <summary>
    ''' Assigning to the function name sets the return value that is returned when the function
    ''' ends.
    ''' </summary>
    Private Shared Function FreeTcpPort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreeTcpPort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Shared Function FreeUdpPort() As Integer
        ' Binding port 0 picks a free UDP port, released again when the client is disposed.
        Using u As New UdpClient(0)
            Return CType(u.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Private Shared Sub SendDatagram(port As Integer, message As String)
        Using u As New UdpClient()
            Dim b = Text.Encoding.UTF8.GetBytes(message)
            u.Send(b, b.Length, "127.0.0.1", port)
        End Using
    End Sub

    ''' <summary>
    ''' Callback stays None unless given; the ondata scripts pass DataReceivedUtf8 so received data
    ''' reaches them as text.
    ''' </summary>
    Private Shared Function Script(id As Integer, name As String, body As String, Optional callback As AvailableCallbacks = AvailableCallbacks.None) As ScriptState
        Return New ScriptState With {.Id = id, .FunctionName = name, .Script = body, .Callback = callback}
    End Function

    ''' <summary>
    ''' The service started by mono-service in a folder of its own: a UDP receiver (Id 1), a TCP
    ''' client receiver (Id 2) connected to this test (Lines) and the given scripts; onstart sends
    ''' START on receiver 2 once the engine is enabled.
    ''' </summary>
    Private Class ServiceRun
        Implements IDisposable
        ''' <summary>
        ''' Each run has its own folder, deleted in Dispose.
        ''' </summary>
        Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "raldalia-" & Guid.NewGuid.ToString("N"))
        ''' <summary>
        ''' Ports are chosen when the run is created and written into its Settings.xml.
        ''' </summary>
        Public ReadOnly ControlPort As Integer = FreeTcpPort(), WebPort As Integer = FreeTcpPort(), UdpPort As Integer = FreeUdpPort()
        Public ReadOnly Lines As StreamReader
        Private ReadOnly service As Process
        ''' <summary>
        ''' The service's output and error lines are collected for assert messages.
        ''' </summary>
        Private ReadOnly output As New ConcurrentQueue(Of String)
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
        Private ReadOnly client As TcpClient

        Public Sub New(mailPort As Integer, ParamArray scripts As ScriptState())
            Directory.CreateDirectory(Dir)
            ' Copies the test build output, so RaldaLiaService.exe runs from its own folder with
            ' its own lock file.
            For Each f In Directory.GetFiles(AppContext.BaseDirectory)
                File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
            Next
            ' Started before the settings are built, so its port can be written into them.
            listener.Start()
            Dim settings = <configuration><globalSettings>
                               <tcpControl><%= ControlPort %></tcpControl>
                               <webPort><%= WebPort %></webPort>
                               <luaEngineStartUpDelay>1</luaEngineStartUpDelay>
                               <mailServer>127.0.0.1</mailServer><mailPort><%= mailPort %></mailPort><mailFrom>raldalia@localhost</mailFrom>
                               <mailGroups><mailGroup><name>ops</name><guid>g-1</guid>
                                   <addresss><address>a@example.com</address><address>b@example.com</address></addresss>
                               </mailGroup></mailGroups>
                               <UDPReceivers><UDPReceiver><Enabled>True</Enabled><Id>1</Id><Port><%= UdpPort %></Port></UDPReceiver></UDPReceivers>
                               <TCPClientReceivers><TCPClientReceiver><Enabled>True</Enabled><Id>2</Id><Address>127.0.0.1</Address>
                                   <Port><%= CType(listener.LocalEndpoint, IPEndPoint).Port %></Port></TCPClientReceiver></TCPClientReceivers>
                           </globalSettings></configuration>
            settings.Save(Path.Combine(Dir, "Settings.xml"))
            ' Scripts go into the service's database file in the run folder.
            Using db As New LiteDB.LiteDatabase(Path.Combine(Dir, RaldaLia.DatabaseFileName))
                ' onstart is appended with Id 100 after the given scripts, so every run sends
                ' START.
                db.GetCollection(Of ScriptState)("scripts").InsertBulk(scripts.Append(Script(100, "onstart", "function onstart() Send(2, 'START\n') end")))
            End Using
            ' The lock file service.lock is created in the run folder; Stop reads the pid from it.
            Dim info As New ProcessStartInfo("mono-service", "--debug -l:service.lock RaldaLiaService.exe") With {
                .WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            service = Process.Start(info)
            ' Handlers are attached before BeginOutputReadLine so no line is missed.
            AddHandler service.OutputDataReceived, Sub(s, e) output.Enqueue(e.Data)
            AddHandler service.ErrorDataReceived, Sub(s, e) output.Enqueue(e.Data)
            service.BeginOutputReadLine()
            service.BeginErrorReadLine()
            Try
                Dim accept = listener.AcceptTcpClientAsync()
                ' Waits up to 30 s for receiver 2 to connect; on failure the message shows the
                ' service's output.
                Assert.True(accept.Wait(30000), "the service's TCP client receiver connects: " & String.Join(vbLf, output))
                client = accept.Result
                client.ReceiveTimeout = 30000
                Lines = New StreamReader(client.GetStream())
                ' START from onstart shows the engine is enabled and running scripts.
                Assert.Equal("START", Lines.ReadLine())
            Catch
                ' A constructor that throws leaves no object for Using to dispose, so the process
                ' and folder are cleaned up here before rethrowing.
                Dispose()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Stops the service as its users do (SIGTERM to the pid in the lock file); with endLink the
        ''' test's end of receiver 2 closes as soon as onstop's STOP arrives, while the service stops.
        ''' </summary>
        Public Sub [Stop](Optional endLink As Boolean = False)
            ' kill with no signal sends SIGTERM to the pid in service.lock.
            Process.Start(New ProcessStartInfo("sh", "-c ""kill $(cat service.lock)""") With {.WorkingDirectory = Dir, .UseShellExecute = False}).WaitForExit()
            If endLink Then
                ' STOP from onstop is read first, so the receiver's link closes while the service
                ' is stopping.
                Assert.Equal("STOP", Lines.ReadLine())
                client.Close()
            End If
            ' The service must exit within 30 s with exit code 0.
            Assert.True(service.WaitForExit(30000) AndAlso service.ExitCode = 0, "the service ends cleanly: " & String.Join(vbLf, output))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kills a process still running after a failed start or stop.
            If Not service.HasExited Then service.Kill()
            ' client is Nothing when the constructor failed before the accept.
            client?.Close()
            listener.Stop()
            Directory.Delete(Dir, True)
        End Sub
    End Class

    <Fact>
    Public Sub J29_StartsFromSettingsRunsScriptsAndStops()
        ' Port 25 is written as the mail port; this test sends no mail.
        Using run As New ServiceRun(25,
                Script(1, "ondata", "function ondata(info, id, text) Send(2, 'GOT ' .. text .. ' ON ' .. id .. '\n') end", AvailableCallbacks.DataReceivedUtf8),
                Script(2, "onstop", "function onstop() Send(2, 'STOP\n') end"))
            Using control As New TcpClient("127.0.0.1", run.ControlPort)
                Dim stream = control.GetStream()
                Dim ask = Text.Encoding.ASCII.GetBytes("GET SERVERSTATUS,VERSION" & vbCrLf)
                stream.Write(ask, 0, ask.Length)
                control.ReceiveTimeout = 10000
                ' The control port answers a GET with no login.
                Assert.Matches("^STATUS SERVERSTATUS=3,VERSION=[0-9.]+$", New StreamReader(stream).ReadLine())
            End Using
            ' Opening a connection is enough to show the web port is listening.
            Using web As New TcpClient("127.0.0.1", run.WebPort)
            End Using
            SendDatagram(run.UdpPort, "ping")
            ' The ondata script gets the text and the id of the UDP receiver.
            Assert.Equal("GOT ping ON 1", run.Lines.ReadLine())

            run.Stop(endLink:=True)
            For Each port In {run.ControlPort, run.WebPort}
                ' After the stop, connections to both ports are refused.
                Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", port).Close())
            Next
            ' Binding the UDP port again only works once the service has released it.
            Call New UdpClient(run.UdpPort).Close()
            Assert.Contains("RaldaLia stopped", File.ReadAllText(Path.Combine(run.Dir, "logs", "RaldaLia.log")))
        End Using
    End Sub

    ''' <summary>A minimal SMTP server: each message's RCPT lines and text, in order received.</summary>
    Private Class SmtpServer
        Implements IDisposable
        ''' <summary>
        ''' Each entry is one message: its RCPT lines, then its DATA lines.
        ''' </summary>
        Public ReadOnly Mails As New BlockingCollection(Of String)
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)

        Public Sub New()
            listener.Start()
            ' Serves on a thread-pool task while the test goes on.
            Task.Run(AddressOf Serve)
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Private Sub Serve()
            Try
                Do
                    ' One client at a time; AutoFlush and CRLF line ends let each reply go out at
                    ' once.
                    Using client = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                        writer.WriteLine("220 test")
                        Dim mail As New Text.StringBuilder
                        Dim line = reader.ReadLine()
                        ' The client ends at QUIT or when the connection closes and ReadLine
                        ' returns Nothing.
                        Do While line IsNot Nothing AndAlso Not line.StartsWith("QUIT")
                            ' RCPT lines are kept; other commands only get the 250 reply.
                            If line.StartsWith("RCPT") Then mail.AppendLine(line)
                            If line = "DATA" Then
                                writer.WriteLine("354 go on")
                                line = reader.ReadLine()
                                ' Lines are copied until the lone "." that ends DATA.
                                Do Until line = "."
                                    mail.AppendLine(line)
                                    line = reader.ReadLine()
                                Loop
                                ' The message is published only once its terminating dot has been
                                ' read.
                                Mails.Add(mail.ToString)
                            End If
                            ' Each command, and the end of DATA, is answered with 250.
                            writer.WriteLine("250 ok")
                            line = reader.ReadLine()
                        Loop
                        writer.WriteLine("221 bye")
                    End Using
                Loop
            Catch ex As Exception
                ' The listener was stopped.
            End Try
        End Sub

        Public Function NextMail() As String
            Dim mail As String = Nothing
            ' Waits up to 30 s for a message and fails the test when none arrives.
            Assert.True(Mails.TryTake(mail, 30000), "a mail arrives")
            Return mail
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Stop()
        End Sub
    End Class

    <Fact>
    Public Sub J37_ScriptEmailGoesToGroupOrAddress()
        ' Using disposes in reverse order, so the service run ends before the SMTP server stops.
        Using smtp As New SmtpServer(), run As New ServiceRun(smtp.Port,
                Script(1, "ondata", "function ondata(info, id, text) Email('Alert ' .. text, 'Body', text) end", AvailableCallbacks.DataReceivedUtf8))
            ' A mail group by its name, the same group by its guid, then a plain address.
            For Each sendTo In {"ops", "g-1"}
                ' The datagram text is both the recipient passed to Email and the end of the
                ' subject.
                SendDatagram(run.UdpPort, sendTo)
                Dim mail = smtp.NextMail()
                ' A group mail goes to each address in the group.
                Assert.Contains("RCPT TO:<a@example.com>", mail)
                Assert.Contains("RCPT TO:<b@example.com>", mail)
                Assert.Contains("Subject: Alert " & sendTo, mail)
            Next
            SendDatagram(run.UdpPort, "c@example.com")
            Dim plain = smtp.NextMail()
            Assert.Contains("RCPT TO:<c@example.com>", plain)
            ' A plain address receives the mail alone, without the group's addresses.
            Assert.DoesNotContain("a@example.com", plain)
            ' The From header is built from mailFrom with a display name.
            Assert.Contains("From: RaldaLia Service <raldalia@localhost>", plain)
            run.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub SettingsReading_EscapesMissingElementsDisabledReceiversRules()
        If Engine.Logger Is Nothing Then Engine.Logger = log4net.LogManager.GetLogger("tests")
        Dim dir = Path.Combine(Path.GetTempPath(), "raldalia-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "rules"))
        ' One free port for the enabled receiver, one for the disabled receiver.
        Dim onPort = FreeUdpPort(), offPort = FreeUdpPort()
        ' No Redundancy section, no keepsLogsForDays.
        Dim settings = <configuration><globalSettings><webPort><%= FreeTcpPort() %></webPort>
                           <webTheme>1</webTheme><pfSyncLoggingLevel>Verbose</pfSyncLoggingLevel>
                           <UDPReceivers>
                               <UDPReceiver><Enabled>True</Enabled><Id>1</Id><Port><%= onPort %></Port></UDPReceiver>
                               <UDPReceiver><Enabled>False</Enabled><Id>3</Id><Port><%= offPort %></Port></UDPReceiver>
                           </UDPReceivers>
                           <TCPClientReceivers><TCPClientReceiver><Enabled>False</Enabled><Id>2</Id><Port>9</Port>
                               <InitMsg>A\tB\r\n</InitMsg><KeepAliveMsg>PING\n</KeepAliveMsg></TCPClientReceiver></TCPClientReceivers>
                           <PathfinderCoreSyncGroups><PathfinderCoreSyncGroup><Id>sg</Id><Name>G</Name><LoggingLevel>1</LoggingLevel>
                               <PathfinderCoreInstances><PathfinderCoreInstance>5</PathfinderCoreInstance><PathfinderCoreInstance>6</PathfinderCoreInstance></PathfinderCoreInstances>
                               <Properties><Property><Path>Routers#1</Path><Value>Name</Value><CaseSensitive>False</CaseSensitive><ReadOnlyInstances>6</ReadOnlyInstances></Property></Properties>
                           </PathfinderCoreSyncGroup></PathfinderCoreSyncGroups>
                       </globalSettings></configuration>
        settings.Save(Path.Combine(dir, "Settings.xml"))
        File.WriteAllText(Path.Combine(dir, "rules", "W1.json"), "[{""WorkflowName"": ""W1"", ""Rules"": [{""RuleName"": ""R1"", ""Expression"": ""data == \""x\"""", ""SuccessEvent"": ""y""}]}]")
        Dim svc As New RaldaLia
        svc.ReadSettings(dir)
        Try
            ' With no keepsLogsForDays element the value is 30.
            Assert.Equal(30, svc.keepsLogsForDays)
            ' webTheme 1 is read as the dark theme.
            Assert.Equal(Http.bootstrapTheme.dark, svc.http.cssTheme)
            Assert.Equal(PathfinderSyncGroup.LoggingLevelEnum.Verbose, svc.GlobalLoggingLevel)
            ' With no Redundancy section, the redundancy server is disabled on port 10000.
            Assert.False(svc.redundantServer.Enabled)
            Assert.Equal(10000, svc.redundantServer.BindPort)

            Dim channels = svc.luaEngine.GetDataChannels()
            Dim tcp = DirectCast(channels.Find(Function(x) x.Id = 2), TcpRxClientDataChannel)
            ' The escapes \t, \r and \n in the XML become tab, CR and LF.
            Assert.Equal("A" & vbTab & "B" & vbCr & vbLf, tcp.InitMsg)
            Assert.Equal("PING" & vbLf, tcp.KeepAliveMsg)
            ' A disabled receiver does not connect.
            Assert.False(tcp.IsConnected)
            Assert.True(channels.Find(Function(x) x.Id = 1).IsConnected)
            Assert.False(channels.Find(Function(x) x.Id = 3).IsConnected)
            ' The disabled receiver's port can still be bound, so it was never taken.
            Call New UdpClient(offPort).Close()

            Dim group = svc.PFCoreSyncGroups.Single()
            ' PFClients joins the client ids with commas.
            Assert.Equal({"sg", "G", "5,6"}, {group.Id, group.Name, group.PFClients})
            ' The group has no Enabled element and stays disabled.
            Assert.False(group.Enabled)
            ' LoggingLevel 1 is read as Info.
            Assert.Equal(PathfinderSyncGroup.LoggingLevelEnum.Info, group.LoggingLevel)
            ' ReadOnlyInstances 6 becomes a list holding only 6.
            Assert.Equal({6}, group.Properties.Single().readOnlyInstances)
            Assert.False(group.Properties.Single().caseSensitive)

            ' The rules file is read, but without a licence no workflow goes into the rules engine.
            Assert.Equal("W1", svc.workFlows.Single().WorkflowName)
            Assert.Equal(0, svc.GlobalRulesCounter)
        Finally
            ' The engine, web server and folder are cleaned up even when an assert fails.
            svc.luaEngine.Dispose()
            svc.http.Stop()
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
