Imports System.Net
Imports System.Xml
Imports LiteDB
Imports log4net
Imports LuaEngine
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RaldaLiaPrototypes
Imports RulesEngine.Models

Partial Public Class RaldaLia

    ''' <summary>
    ''' The service's own database beside the exe: Http's "users" and "cookies", and the Lua
    ''' scripts ("scripts", ScriptState documents). The engine keeps raldalia.db for persistent
    ''' variables.
    ''' </summary>
    Public Const DatabaseFileName As String = "RaldaLiaService.db"
    ''' <summary>Wheatstone blades take their control connection on this port.</summary>
    Public Const BladePort As Integer = 55776
    Public db As LiteDatabase
    Private startDelay As Threading.CancellationTokenSource

    ''' <summary>
    ''' Startup depends on this order. Logging starts first so every later failure is logged. The
    ''' database opens before ReadSettings because Http receives it there. Handlers attach after
    ''' ReadSettings, and scripts load after that. Any exception is logged with its stack trace and
    ''' rethrown, so the service fails to start.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim dir As String = My.Application.Info.DirectoryPath
        StartLogging(dir)
        Try
            logger.Info("RaldaLia starting in " & dir)
            db = New LiteDatabase(IO.Path.Combine(dir, DatabaseFileName))
            ReadSettings(dir)
            ' ReadSettings creates a new Engine, so these handlers must attach after that call;
            ' attached earlier, they would hook an engine that is then replaced.
            AddHandler luaEngine.EmailEvent, AddressOf OnEmailEvent
            AddHandler luaEngine.LuaDebugMessage, AddressOf OnLuaDebugMessage
            ' Only scripts with Enabled set are added. A script that throws is logged with its Id
            ' and FunctionName and skipped, so the remaining scripts still load.
            For Each script In db.GetCollection(Of ScriptState)("scripts").FindAll().Where(Function(x) x.Enabled)
                Try
                    luaEngine.AddScript(script)
                Catch ex As Exception
                    logger.Error("Script " & script.Id & " " & script.FunctionName & " - " & ex.Message)
                End Try
            Next
            ' A port of 0, the default when tcpControl is missing, leaves the control protocol
            ' unconnected.
            If TCPControlPort > 0 Then
                ControlProtocol.Port = TCPControlPort
                ControlProtocol.Connect()
            End If
            ' The dictionary values are the TCPConnections built in ReadSettings. Each one
            ' connects on its own thread-pool task, so a slow blade does not hold up start, and
            ' nothing here waits for the result.
            For Each blade In wheatstoneblades.Values
                Task.Run(AddressOf blade.Connect)
            Next
            ' RuleCount is the same limit ReadSettings uses to cap the workflows given to the
            ' rules engine.
            logger.Info("Licence: " & If(EPLicence.IsLicensed, "licensed", "not licensed, " & EPLicence.RuleCount & " rules workflows allowed"))
            startDelay = New Threading.CancellationTokenSource
            ' The delay setting is in seconds, so 5 waits 5000 ms and 0 finishes at once. If
            ' OnStop cancels the token first, the delay task ends cancelled, OnlyOnRanToCompletion
            ' skips the continuation, and the engine is never enabled.
            Task.Delay(startLuaScriptDelay * 1000, startDelay.Token).ContinueWith(Sub(t) EnableLuaEngine(), TaskContinuationOptions.OnlyOnRanToCompletion)
        Catch ex As Exception
            logger.Error("RaldaLia start failed - " & ex.ToString)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool continuation. The engine is enabled before the start-up script runs,
    ''' and a failure in that script is only logged, so the engine stays enabled.
    ''' </summary>
    Private Sub EnableLuaEngine()
        luaEngine.EngineEnabled = True
        logger.Info("Lua engine enabled")
        Try
            luaEngine.RunStartUpScript()
        Catch ex As Exception
            logger.Error("onstart - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling the pending enable comes first, so a stop during the start delay cannot enable
    ''' the engine afterwards. The shutdown script then runs while the engine is still enabled.
    ''' </summary>
    Protected Overrides Sub OnStop()
        logger.Info("RaldaLia stopping")
        ' The null-conditional call covers an OnStart that failed before startDelay was created.
        startDelay?.Cancel()
        Try
            ' A failing shutdown script is logged, and stopping continues.
            luaEngine.RunShutdown()
        Catch ex As Exception
            logger.Error("onstop - " & ex.Message)
        End Try
        ' The channels go first: their status changes are still sent to the web clients.
        luaEngine.EngineEnabled = False
        luaEngine.Dispose()
        http.Stop()
        ControlProtocol.Disconnect()
        ' The redundancy server is disabled before it is disposed.
        redundantServer.Enabled = False
        redundantServer.Dispose()
        For Each blade In wheatstoneblades.Values
            blade.Dispose()
        Next
        ' The database is disposed last, after Http, which was given it, has stopped.
        db.Dispose()
        logger.Info("RaldaLia stopped")
    End Sub

    ''' <summary>
    ''' The service's log: a file a day under logs beside the exe (GetLogs reads it), and the
    ''' syslog server too when syslog is enabled in the settings.
    ''' </summary>
    Private Sub StartLogging(dir As String)
        ' An already configured repository returns at once, so a second call in the same process
        ' adds no second file appender.
        Dim repository = LogManager.GetRepository(GetType(RaldaLia).Assembly)
        If repository.Configured Then Return
        Dim layout As New log4net.Layout.PatternLayout("%date %-5level %logger - %message%newline")
        layout.ActivateOptions()
        ' StaticLogFileName with date rolling keeps the current file named RaldaLia.log. At each
        ' day change, log4net renames that file with a yyyyMMdd suffix.
        Dim file As New log4net.Appender.RollingFileAppender With {
            .File = IO.Path.Combine(dir, "logs", "RaldaLia.log"), .AppendToFile = True, .StaticLogFileName = True,
            .RollingStyle = log4net.Appender.RollingFileAppender.RollingMode.Date, .DatePattern = "yyyyMMdd", .Layout = layout}
        ' A log4net layout or appender only takes its properties once ActivateOptions is called.
        file.ActivateOptions()
        log4net.Config.BasicConfigurator.Configure(repository, file)
        ' Passing this logger on sends the engine's and the redundancy server's messages to the
        ' same appenders.
        Engine.Logger = logger
        MivoTec.MivoTecServer.Logger = logger
    End Sub

    ''' <summary>
    ''' The host name is resolved once, and the first address is used. A failed lookup or an empty
    ''' result throws, which escapes ReadSettings and fails OnStart.
    ''' </summary>
    Private Sub StartSyslog()
        Dim syslog As New log4net.Appender.RemoteSyslogAppender With {
            .RemoteAddress = Dns.GetHostAddresses(syslogServer).First(), .RemotePort = syslogPort, .Identity = New log4net.Layout.PatternLayout("RaldaLia"),
            .Layout = New log4net.Layout.PatternLayout("%-5level %logger - %message")}
        syslog.ActivateOptions()
        ' The appender is added to the root logger, so every logger writes to syslog as well as to
        ' the file.
        CType(LogManager.GetRepository(GetType(RaldaLia).Assembly), log4net.Repository.Hierarchy.Hierarchy).Root.AddAppender(syslog)
    End Sub

    ''' <summary>A script's Log, to the web clients that asked for debug messages.</summary>
    Private Sub OnLuaDebugMessage(sender As Object, message As Object)
        Try
            ' The message is wrapped as a one-element JSON array holding an object with a debug
            ' property. A failing broadcast is logged and never reaches the script.
            http.BroadcastDebugMessage(New JArray(New JObject(New JProperty("debug", CStr(message?.ToString)))).ToString)
        Catch ex As Exception
            logger.Error("Debug message - " & ex.Message)
        End Try
    End Sub

#Region "E-mail"

    ''' <summary>
    ''' A script's Email(subject, body, to): "to" is a mail group's name or guid (that group's
    ''' addresses) or a plain address. Sent in the background; errors are logged.
    ''' </summary>
    Private Sub OnEmailEvent(sender As Object, e As EmailEventArgs)
        ' Task.Run keeps the script from waiting on SMTP. SendEmail catches everything, so the
        ' task never ends faulted.
        Task.Run(Sub() SendEmail(e.Subject, e.MessageBody, e.ToAddess))
    End Sub

    Private Sub SendEmail(subject As String, body As String, sendTo As String)
        Try
            ' A group matching either its name or its guid is used, and Find returns the first
            ' match. When nothing matches, sendTo itself is the single recipient. For example, a
            ' group name with three addresses sends one message to all three.
            Dim group = mailsettings.emailGroups.Find(Function(x) x.groupname = sendTo OrElse x._guid = sendTo)
            Dim addresses As List(Of String) = If(group IsNot Nothing, group.address, New List(Of String) From {sendTo})
            Dim server = mailsettings.Server
            Dim mail As New EmailMessage(server.server, server.port, addresses, server.mailfrom, body, subject) With {
                .auth = server.auth, .username = server.user, .password = server.pass}
            Using client As New SmtpClient
                ' The port is held as text and converted here, so a non-numeric mailPort throws
                ' and is logged. With SecureSocketOptions.Auto, MailKit chooses the TLS mode from
                ' the port and what the server offers.
                client.Connect(mail.server, CInt(mail.port), SecureSocketOptions.Auto)
                ' Credentials are sent only when mailAuth is set.
                If mail.auth Then client.Authenticate(mail.username, mail.password)
                client.Send(mail.msg)
                ' Disconnect(True) ends the session with QUIT before the client is disposed.
                client.Disconnect(True)
            End Using
            logger.Info("Email """ & subject & """ sent to " & String.Join(", ", addresses))
        Catch ex As Exception
            ' sendTo is logged rather than the resolved list, since the failure may happen before
            ' the addresses are known.
            logger.Error("Unable to send email to " & sendTo & " - " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Settings"

    ''' <summary>
    ''' The reverse of SaveSettings: reads Settings.xml and the rules folder in dir back into the
    ''' members they were saved from and creates the parts they describe: the Lua engine with each
    ''' receiver (added, joined to Http's handlers and connected when enabled), the sync groups, the
    ''' redundancy engine (started when enabled), the control protocol, the web server's settings, the
    ''' blades and the rules. Missing elements keep their defaults. The web server is started before
    ''' any channel connects, since the channels' status changes go to it.
    ''' </summary>
    Public Sub ReadSettings(dir As String)
        Dim xml As New XmlDocument
        ' A missing or malformed Settings.xml throws here, which fails OnStart.
        xml.Load(IO.Path.Combine(dir, "Settings.xml"))
        ' Setting and Flag accept a null node, but the SelectNodes calls below are made on gs
        ' directly, so globalSettings must exist.
        Dim gs As XmlNode = xml.SelectSingleNode("/configuration/globalSettings")

        ' CInt throws on non-numeric text. An element that is present but empty gives "" rather
        ' than the default, and that throws too.
        TCPControlPort = CInt(Setting(gs, "tcpControl", "0"))
        sortingoptions = CInt(Setting(gs, "sortingMode", "0"))
        startLuaScriptDelay = CInt(Setting(gs, "luaEngineStartUpDelay", "0"))
        ' Passing the field's current value as the default keeps its initial value when the
        ' element is missing; the syslog settings below use the same pattern.
        keepsLogsForDays = CInt(Setting(gs, "keepsLogsForDays", CStr(keepsLogsForDays)))
        pfsynctimerinterval = CInt(Setting(gs, "pfSyncTimerInterval", "0"))
        pfdebounceinterval = CInt(Setting(gs, "pfDebounceInterval", "0"))
        GlobalLoggingLevel = ParseEnum(Of PathfinderSyncGroup.LoggingLevelEnum)(Setting(gs, "pfSyncLoggingLevel", "Off"))
        WebPort = CInt(Setting(gs, "webPort", "8080"))
        useEmberPlus = Flag(gs, "useEmberPlus")
        AxiaGpioObj.useAxia = Flag(gs, "useAxia")
        useSSL = Flag(gs, "useSSL")
        sslCertPath = Setting(gs, "sslCertPath")
        sslCertPass = Setting(gs, "sslCertPass")
        syslogEnabled = Flag(gs, "syslogEnabled")
        syslogServer = Setting(gs, "syslogRemoteAddress", syslogServer)
        syslogPort = CInt(Setting(gs, "syslogRemotePort", CStr(syslogPort)))
        ' Syslog starts here, as soon as its settings are read, so the rest of the load is logged
        ' to it too.
        If syslogEnabled Then StartSyslog()

        ' Licensing: the service's TLLInterface; no licence verifies here, so it runs unlicensed.
        EPLicence.tlli = New JalteVex.EasyIntegration.TLLInterface()
        JalteVex.HardwareID.EnableVMwareDistinctMode = Flag(gs, "UseVMwareOnly")
        EPLicence.loginpassword = Setting(gs, "password")

        mailsettings.Server = New EmailServerSettings With {
            .server = Setting(gs, "mailServer"), .port = Setting(gs, "mailPort", "25"), .auth = Flag(gs, "mailAuth"),
            .user = Setting(gs, "mailUser"), .pass = Setting(gs, "mailPass"), .mailfrom = Setting(gs, "mailFrom")}
        mailsettings.emailGroups = New List(Of EmailGroup)
        ' Each mailGroup's address elements are read from the child spelled "addresss", and each
        ' element's text becomes one address.
        For Each n As XmlNode In gs.SelectNodes("mailGroups/mailGroup")
            Dim group As New EmailGroup(Setting(n, "name"), Setting(n, "guid"))
            For Each address As XmlNode In n.SelectNodes("addresss/address")
                group.Add(address.InnerText)
            Next
            mailsettings.emailGroups.Add(group)
        Next

        ' A fresh Engine and Http are created on each call, and OnStart attaches its engine
        ' handlers only after this.
        luaEngine = New Engine()
        ' The web pages and the websocket share one port.
        http = New Http With {.RaldaLia = Me, .logger = LogManager.GetLogger(GetType(Http)), .EmailServerSettings = mailsettings,
            .EPLicence = EPLicence, .isLicenced = EPLicence.IsLicensed, .axiagpio = AxiaGpioObj, .port = WebPort, .websocketport = WebPort,
            .useSsl = useSSL, .LoggingEnabled = Flag(gs, "webApiLogging"),
            .cssTheme = ParseEnum(Of Http.bootstrapTheme)(Setting(gs, "webTheme", "0")),
            .webuiMode = ParseEnum(Of Http.webMode)(Setting(gs, "webMode", "0")), .db = db}
        http.Start(sslCertPath, sslCertPass)
        ' The control protocol is created here but connected only in OnStart, and only when
        ' tcpControl is above 0.
        ControlProtocol = New ControlProtocol(Me) With {.Name = "Control Protocol", .LoggingEnabled = Flag(gs, "tcpControlLogging")}

        For Each n As XmlNode In gs.SelectNodes("UDPReceivers/UDPReceiver")
            Dim rx As New UdpRxDataChannel With {.Id = ReadId(n), .Name = Setting(n, "Name"), .LoggingEnabled = Flag(n, "LoggingEnabled"), .Port = CInt(Setting(n, "Port", "0"))}
            ' Each receiver joins the engine and Http before Enabled is set, so the status change
            ' from enabling already reaches their handlers.
            AddChannel(rx)
            rx.Enabled = Flag(n, "Enabled")
        Next
        For Each n As XmlNode In gs.SelectNodes("TCPReceivers/TCPReceiver")
            Dim rx As New TcpRxServerDataChannel With {.Id = ReadId(n), .Name = Setting(n, "Name"), .LoggingEnabled = Flag(n, "LoggingEnabled"), .Port = CInt(Setting(n, "Port", "0"))}
            AddChannel(rx)
            rx.Enabled = Flag(n, "Enabled")
        Next
        For Each n As XmlNode In gs.SelectNodes("TCPClientReceivers/TCPClientReceiver")
            Dim rx As New TcpRxClientDataChannel
            ReadClient(rx, n)
            AddChannel(rx)
            rx.Enabled = Flag(n, "Enabled")
        Next
        ' An Axia node has no Enabled of its own: the global useAxia switches it.
        For Each n As XmlNode In gs.SelectNodes("AxiaReceivers/AxiaReceiver")
            Dim rx As New AxiaRxDataChannel With {.Id = ReadId(n), .Name = Setting(n, "Name"), .LoggingEnabled = Flag(n, "LoggingEnabled"),
                .IPAddress = IPAddress.Parse(Setting(n, "IpAddress", "127.0.0.1")), .Port = CInt(Setting(n, "Port", "93"))}
            AddChannel(rx)
            rx.Enabled = AxiaGpioObj.useAxia
        Next
        ' A timer keeps its schedule while disabled and fires only when enabled.
        For Each n As XmlNode In gs.SelectNodes("EventTimers/EventTimer")
            Dim rx As New LuaTimer With {.Id = ReadId(n), .Name = Setting(n, "Name"), .LoggingEnabled = Flag(n, "LoggingEnabled"),
                .Time = TimeSpan.Parse(Setting(n, "Time", "00:00:00")), .Enabled = Flag(n, "Enabled")}
            AddChannel(rx)
            rx.Connect()
        Next
        For Each n As XmlNode In gs.SelectNodes("Watchers/Watcher")
            Dim rx As New FileWatcherDataChannel With {.Id = ReadId(n), .Name = Setting(n, "Name"), .LoggingEnabled = Flag(n, "LoggingEnabled"),
                .FilePath = Setting(n, "Path"), .Filter = Setting(n, "Filter", "*.*")}
            AddChannel(rx)
            ' A watcher's Filter defaults to *.* when the element is missing.
            rx.isEnabled = Flag(n, "Enabled")
        Next
        For Each n As XmlNode In gs.SelectNodes("ZettaReceivers/ZettaReceiver")
            Dim rx As New ZettaClientDataChannel With {.Id = ReadId(n), .Name = Setting(n, "Name"), .LoggingEnabled = Flag(n, "LoggingEnabled"),
                .IPAddress = IPAddress.Parse(Setting(n, "Address", "127.0.0.1")), .Port = CInt(Setting(n, "Port", "0")),
                .Username = Setting(n, "Username"), .Password = Setting(n, "Password"), .AlertingEnabled = Flag(n, "AlertingEnabled"),
                .ignoreQueueChanges = Flag(n, "IgnoreQueueChanges")}
            For Each site As XmlNode In n.SelectNodes("ZettaSites/ZettaSite")
                rx.myzettasites.Add(New zettaSite(Setting(site, "Name"), CInt(Setting(site, "Id", "0"))))
            Next
            AddChannel(rx)
            rx.Enabled = Flag(n, "Enabled")
        Next
        For Each n As XmlNode In gs.SelectNodes("PathfinderCoreInstances/PathfinderCore")
            ' Values above 32767 overflow CShort and throw. The TCP client settings come from
            ' ReadClient after these.
            Dim rx As New PathfinderCoreDataChannel With {.AlertingEnabled = Flag(n, "AlertingEnabled"),
                .AllServicesLoaded = Setting(n, "AwaitAllServices", "AllServicesLoaded"), .AllServiceLoadedDelay = CInt(Setting(n, "AwaitAllServicesDelayTime", "0")),
                .HttpPort = CShort(Setting(n, "HttpPort", "80")), .PriorityLevel = CShort(Setting(n, "PriorityLevel", "0")),
                .Username = Setting(n, "Username"), .Password = Setting(n, "Password")}
            ReadClient(rx, n)
            AddChannel(rx)
            rx.Enabled = Flag(n, "Enabled")
        Next

        For Each n As XmlNode In gs.SelectNodes("PathfinderCoreSyncGroups/PathfinderCoreSyncGroup")
            ' A group with no Id element passes Nothing to the constructor.
            Dim group As New PathfinderSyncGroup(Setting(n, "Id", Nothing)) With {.Name = Setting(n, "Name"),
                .SettleTimeSecs = CShort(Setting(n, "SettleTimeSecs", "60")), .isOneTimeSync = Flag(n, "OneTimeSync"),
                .LoggingLevel = ParseEnum(Of PathfinderSyncGroup.LoggingLevelEnum)(Setting(n, "LoggingLevel", "Global"))}
            For Each client As XmlNode In n.SelectNodes("PathfinderCoreInstances/PathfinderCoreInstance")
                group.PathfinderCoreClients.Add(CShort(client.InnerText))
            Next
            For Each p As XmlNode In n.SelectNodes("Properties/Property")
                ' ReadOnlyInstances is a comma list, so "1,,3" gives {1, 3} and a missing element
                ' gives an empty array. CaseSensitive defaults to True.
                group.Properties.Add(New PathfinderSyncGroupProperty With {.PropertyPath = Setting(p, "Path"), .PropertyValues = Setting(p, "Value"),
                    .Debounce = Flag(p, "Debounce"), .caseSensitive = Flag(p, "CaseSensitive", True),
                    .readOnlyInstances = Setting(p, "ReadOnlyInstances").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) CInt(x)).ToArray})
            Next
            PFCoreSyncGroups.Add(group)
            ' Groups are joined to Http whether or not they are enabled.
            http.JoinHandlers(group)
            ' Subscriptions go out only for enabled groups, once for each client id, after Enabled
            ' is set.
            If Flag(n, "Enabled") Then
                group.Enabled = True
                For Each clientId In group.PathfinderCoreClients
                    SendPFCoreSubscriptions(group, clientId)
                Next
            End If
        Next

        ' With no Redundancy element, red is Nothing, and every Setting and Flag below returns its
        ' default.
        Dim red As XmlNode = gs.SelectSingleNode("Redundancy")
        ' StartupMode is read as a number and cast to ServerStatus, so its default of 1 is the
        ' enum value numbered 1.
        redundantServer = New MivoTec.MivoTecServer With {.LoggingEnabled = Flag(red, "LoggingEnabled"),
            .PreferredState = CType(CInt(Setting(red, "StartupMode", "1")), MivoTec.ServerStatus), .BindPort = CInt(Setting(red, "ServerPort", "10000")),
            .Timeout = CInt(Setting(red, "InitialTimeout", "10")), .ControlMode = ParseEnum(Of MivoTec.ControlMode)(Setting(red, "ControlMode", "manual")),
            .ConnectAddress = IPAddress.Parse(Setting(red, "RemoteClient/Address", "127.0.0.1")), .ConnectPort = CInt(Setting(red, "RemoteClient/Port", "10001")),
            .BindAdapter = Setting(red, "ServerAdapter")}
        redundantServer.Enabled = Flag(red, "Enabled")

        For Each n As XmlNode In gs.SelectNodes("wheatstoneBlade/blade")
            Dim blade As New WheatstoneBlade With {.name = Setting(n, "name")}
            ' Without a saved guid, the blade keeps the random guid from its field initializer, so
            ' that blade gets a new guid on each load.
            If Setting(n, "guid") <> "" Then blade._guid = Setting(n, "guid")
            ' Every blade is reached on BladePort; only the address comes from the settings.
            Dim connection As New TCPConnection(Setting(n, "address"), BladePort)
            AddHandler connection.SockError, Sub(message, sender) logger.Warn("Blade " & sender.address & " - " & message)
            wheatstoneblades.Add(blade, connection)
        Next

        ' Rules: each file is the JSON array of workflows SaveSettings writes; the engine gets as many
        ' as the licence allows.
        workFlows = New List(Of Workflow)
        Dim rulesDir As String = IO.Path.Combine(dir, "rules")
        If IO.Directory.Exists(rulesDir) Then
            ' Files load in sorted path order, which fixes which workflows survive the licence
            ' cap. With RuleCount 2, a.json holding three workflows and b.json holding one, the
            ' engine gets the first two from a.json.
            For Each file In IO.Directory.GetFiles(rulesDir, "*.json").OrderBy(Function(x) x)
                Try
                    ' A file that fails to read or deserialize is logged and skipped, and the
                    ' other files still load.
                    workFlows.AddRange(JsonConvert.DeserializeObject(Of List(Of Workflow))(IO.File.ReadAllText(file)))
                Catch ex As Exception
                    logger.Error("Rules file " & file & " - " & ex.Message)
                End Try
            Next
        End If
        ' workFlows keeps every workflow read; only the first RuleCount go to the engine.
        rulesEngine = New RaldaLiaRulesEngine(workFlows.Take(EPLicence.RuleCount).ToList)
        logger.Info("Rules: " & GlobalRulesCounter & " of " & workFlows.Count & " workflows loaded")
    End Sub

    Private Sub AddChannel(rx As IDataChannelReceive)
        ' The engine receives the channel before Http joins its handlers; callers set Enabled only
        ' after this.
        luaEngine.AddReceiver(rx)
        http.JoinHandlers(rx)
    End Sub

    ''' <summary>The TCP client settings a TCP client receiver and a Pathfinder Core instance share.</summary>
    Private Sub ReadClient(rx As TcpRxClientDataChannel, n As XmlNode)
        ' A TcpRxClientDataChannel or a PathfinderCoreDataChannel is filled in place, so the
        ' Pathfinder settings already set on it are kept.
        rx.Id = ReadId(n)
        rx.Name = Setting(n, "Name")
        rx.LoggingEnabled = Flag(n, "LoggingEnabled")
        rx.IPAddress = IPAddress.Parse(Setting(n, "Address", "127.0.0.1"))
        rx.Port = CInt(Setting(n, "Port", "0"))
        rx.InitMsg = Unescape(Setting(n, "InitMsg"))
        rx.KeepAliveEnabled = Flag(n, "KeepAliveEnabled")
        rx.KeepAliveMsg = Unescape(Setting(n, "KeepAliveMsg"))
        ' A missing KeepAliveInterval keeps the channel's own default, because that value is
        ' passed as the default.
        rx.KeepAliveInterval = CInt(Setting(n, "KeepAliveInterval", CStr(rx.KeepAliveInterval)))
    End Sub

    ''' <summary>The text of node's child element name, or def when there is none.</summary>
    Private Shared Function Setting(node As XmlNode, name As String, Optional def As String = "") As String
        ' A null node, such as a missing Redundancy element, gives def. An element that is present
        ' but empty gives "", not def.
        Dim child As XmlNode = node?.SelectSingleNode(name)
        Return If(child Is Nothing, def, child.InnerText)
    End Function

    Private Shared Function Flag(node As XmlNode, name As String, Optional def As Boolean = False) As Boolean
        Dim value As String = Setting(node, name)
        ' CBool accepts "True" or "False" in any case, and numeric text such as "1". Missing or
        ' empty text gives def, and any other text throws.
        Return If(value = "", def, CBool(value))
    End Function

    Private Shared Function ReadId(node As XmlNode) As Integer
        ' A node with no Id element gets -1.
        Return CInt(Setting(node, "Id", "-1"))
    End Function

    ''' <summary>An enum saved as its number or its name.</summary>
    Private Shared Function ParseEnum(Of T)(value As String) As T
        ' The match ignores case, and numeric text such as "0" is accepted. Empty or unknown text
        ' throws ArgumentException.
        Return CType([Enum].Parse(GetType(T), value, True), T)
    End Function

    ''' <summary>The escaped \r, \n and \t of an InitMsg or KeepAliveMsg back into the characters.</summary>
    Private Shared Function Unescape(value As String) As String
        ' Visual Basic strings have no escapes, so "\r" is a backslash followed by r. "HELLO\r\n"
        ' therefore becomes HELLO followed by CR and LF, and an empty value stays empty.
        Return value.Replace("\r", vbCr).Replace("\n", vbLf).Replace("\t", vbTab)
    End Function

#End Region

End Class
