Imports log4net
Imports LuaEngine
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Web
Imports ccsTimer
Imports EmberLib
Imports log4net.Appender
Imports log4net.Layout
Imports MailKit.Net.Smtp
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports TcpClientConnection
Imports TreeksLicensingLibraryCore.Model
Imports TreeksLicensingLibraryCore.Utils
Imports NLua
Imports System.Net.Mail
Imports RulesEngine
Imports RaldaLiaPrototypes
Imports System.IO.Compression
Imports System.IO.Ports
Imports DateTime = System.DateTime
Imports WebSocketSharp.Server
Imports WebSocketSharp
Imports System.Threading.Thread
Imports LiteDB
Imports System.DirectoryServices


Partial Public Class Http

    Public RaldaLia As RaldaLia
    Public axiagpio As AxiaGPIO
    Public useSsl As Boolean


    ''' <summary>
    ''' Builds the /settings reply as a JArray in which each element is an object with a single
    ''' property, such as [{"networkInterface": ...}, {"emailGroups": ...}]. OnHttpRequest calls it
    ''' only for a logged-in session and passes that session's ExtendedCookie, which here only
    ''' GetClientKeys reads. If any step throws, the whole reply is lost and Nothing is returned.
    ''' </summary>
    Private Function buildJsonArray_settings(Optional ccextend As ExtendedCookie = Nothing) As String
        Try
            Dim json As New JArray()
            Dim emailGroups = New JArray()
            Dim WSblades = New JArray()

            'Email Settings
            Dim emailServerArray As New JArray()
            ' The server settings go out as a one-element array. The password is sent as Base64 of
            ' its ASCII bytes, so "ab" becomes "YWI=".
            emailServerArray.Add(New JObject(
                               New JProperty("auth", EmailServerSettings.Server.auth),
                               New JProperty("mailfrom", EmailServerSettings.Server.mailfrom),
                               New JProperty("audioSend", EmailServerSettings.Server.sendAudio),
                               New JProperty("server", EmailServerSettings.Server.server),
                               New JProperty("serverport", EmailServerSettings.Server.port),
                               New JProperty("user", EmailServerSettings.Server.user),
                               New JProperty("password", Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes((EmailServerSettings.Server.pass)))))
                               )

            ' Email groups are listed by ID and name only. Their other members are not sent.
            For emailgroup = 0 To EmailServerSettings.emailGroups.Count - 1
                emailGroups.Add(New JObject(
                                   New JProperty("ID", EmailServerSettings.emailGroups(emailgroup)._guid),
                                   New JProperty("Name", EmailServerSettings.emailGroups(emailgroup).groupname))
                                   )
            Next

            If True Then
                ' Each key of wheatstoneblades describes a blade and its value is that blade's
                ' TCPConnection. The address and the connected status come from the connection,
                ' and everything else comes from the key.
                For Each item In RaldaLia.wheatstoneblades
                    WSblades.Add(New JObject(
                                           New JProperty("guid", item.Key._guid),
                                           New JProperty("name", item.Key.name),
                                           New JProperty("address", item.Value.address),
                                           New JProperty("sliocount", item.Key.sliocount),
                                           New JProperty("model", item.Key.model),
                                           New JProperty("version", item.Key.version),
                                           New JProperty("status", If(item.Value.IsConnected = True, "connected", "disconnected")))
                                           )
                Next

            End If

            'network interfaces
            Dim allAdapters = NetworkInterface.GetAllNetworkInterfaces()
            ' Each entry is an anonymous object with Name, IPAddress and UniqueIdentifier.
            ' GetJSONObjectParseErrors turns the list into the networkInterface value.
            Dim ipAddresses As New List(Of Object)
            For Each adapter In allAdapters
                ' Only interfaces that are up are listed. Each one contributes only its first IPv4
                ' unicast address.
                If adapter.OperationalStatus = OperationalStatus.Up Then
                    Dim adapterProperties As IPInterfaceProperties = adapter.GetIPProperties()
                    Dim ips As UnicastIPAddressInformationCollection = adapterProperties.UnicastAddresses
                    Dim ipaddress = ips.FirstOrDefault(Function(a) a.Address.AddressFamily = AddressFamily.InterNetwork)?.Address

                    ' An interface that is up but has no IPv4 address, for example one with only
                    ' IPv6, is skipped.
                    If ipaddress IsNot Nothing Then
                        ipAddresses.Add(New With {.Name = adapter.Name, .IPAddress = ipaddress.ToString(), .UniqueIdentifier = adapter.Id})

                    End If
                End If
            Next

            json.Add(New JObject(New JProperty("networkInterface", GetJSONObjectParseErrors(ipAddresses))))

            json.Add(New JObject(New JProperty("emailGroups", emailGroups)))

            json.Add(New JObject(New JProperty("clientKeys", GetClientKeys(ccextend))))

            json.Add(New JObject(New JProperty("WSblades", WSblades)))
            json.Add(New JObject(New JProperty("emailSettings", emailServerArray)))
            ' Values built with JsonConvert.SerializeObject are strings that contain JSON, so the
            ' client must parse them a second time.
            json.Add(New JObject(New JProperty("rules", JsonConvert.SerializeObject(RaldaLia.workFlows))))
            json.Add(New JObject(New JProperty("rulesEngine", GetJSONObjectParseErrors(RaldaLia.rulesEngine.GetWorkflows))))
            json.Add(New JObject(New JProperty("redundancy", GetJSONObjectParseErrors(RaldaLia.redundantServer))))
            json.Add(New JObject(New JProperty("webSocketPort", port)))
            json.Add(New JObject(New JProperty("webApiLogging", RaldaLia.http.LoggingEnabled)))
            json.Add(New JObject(New JProperty("engineonstartdelay", RaldaLia.startLuaScriptDelay)))
            json.Add(New JObject(New JProperty("luaScripts", JsonConvert.SerializeObject(RaldaLia.luaEngine.GetScripts))))
            json.Add(New JObject(New JProperty("luaDataReceivers", GetJSONObjectParseErrors(RaldaLia.luaEngine.GetReceivers))))
            json.Add(New JObject(New JProperty("licence", JsonConvert.SerializeObject(EPLicence.tlli.MyLicense))))
            ' This value is hand-built JSON text. Booleans concatenate as True or False, and every
            ' value is quoted. An unlicensed service gives
            ' {"isExpired":"True","daysremaining":"0","isEnabled":"False"}, because
            ' Licence.GetRemainingPeriod returns 0.
            json.Add(New JObject(New JProperty("graceperiod", "{""isExpired"":""" & EPLicence.isGracePeriodExpired & """,""daysremaining"":""" & EPLicence.GetRemainingPeriod & """,""isEnabled"":""" & EPLicence.isGracePeriodEnabled & """}")))

            ' The number of workflows loaded is reported next to the licensed limit. For example,
            ' 3 loaded workflows without a verified licence show 3 and 0, because
            ' Licence.RuleCount is 0 when unlicensed and Integer.MaxValue when licensed.
            json.Add(New JObject(New JProperty("currentWorkflowCount", RaldaLia.GlobalRulesCounter)))
            json.Add(New JObject(New JProperty("allowedWorkflowCount", EPLicence.RuleCount)))

            ' The enum names are sent as JSON text so the web page can fill its choices for Axia
            ' control and status types.
            json.Add(New JObject(New JProperty("ControlTypes", JsonConvert.SerializeObject(System.Enum.GetNames(GetType(AxiaControl.ControlType))))))
            json.Add(New JObject(New JProperty("StatusTypes", JsonConvert.SerializeObject(System.Enum.GetNames(GetType(AxiaStatus.Status))))))

            ' The port is sent twice: as a number under webSocketPort and, together with useSSL,
            ' as quoted text under WebsocketPort. The two keys differ only in case.
            json.Add(New JObject(New JProperty("WebsocketPort", "{""port"":""" & port & """,""useSSL"":""" & useSsl & """}")))
            json.Add(New JObject(New JProperty("syslog", "{""port"":""" & RaldaLia.syslogPort & """,""syslogEnabled"":""" & RaldaLia.syslogEnabled & """,""server"":""" & RaldaLia.syslogServer & """}")))
            json.Add(New JObject(New JProperty("fileVersion", Assembly.GetExecutingAssembly().GetName().Version.ToString)))
            json.Add(New JObject(New JProperty("sortingOptions", RaldaLia.sortingoptions)))
            json.Add(New JObject(New JProperty("logPurge", RaldaLia.keepsLogsForDays)))
            json.Add(New JObject(New JProperty("pfSyncTimerInterval", RaldaLia.pfsynctimerinterval)))
            json.Add(New JObject(New JProperty("pfDebounceInterval", RaldaLia.pfdebounceinterval)))
            json.Add(New JObject(New JProperty("pfSyncLoggingLevel", RaldaLia.GlobalLoggingLevel)))
            json.Add(New JObject(New JProperty("ControlProtocol", GetJSONObjectParseErrors(RaldaLia.ControlProtocol))))
            ' In this entry, connectedclients is an unquoted number, while port and loggingEnabled
            ' are quoted strings.
            json.Add(New JObject(New JProperty("csControl", "{""port"":""" & RaldaLia.ControlProtocol.Port & """, ""loggingEnabled"":""" & RaldaLia.ControlProtocol.LoggingEnabled & """,""connectedclients"":" & RaldaLia.ControlProtocol.clients.Count & "}")))
            json.Add(New JObject(New JProperty("cssTheme", cssTheme)))
            json.Add(New JObject(New JProperty("webuiMode", webuiMode)))
            json.Add(New JObject(New JProperty("CPU", BuildCpuStatusJson())))
            json.Add(New JObject(New JProperty("axiagpio", JsonConvert.SerializeObject(RaldaLia.AxiaGpioObj))))

            ' The service declares emberplus as Object and sets it to Nothing, so the Else branch
            ' runs. There connectedclients is the quoted string "0", whereas the first branch
            ' sends a number.
            If (RaldaLia.emberplus IsNot Nothing) Then
                json.Add(New JObject(New JProperty("emberplus", "{""enabled"":""" & RaldaLia.useEmberPlus & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & RaldaLia.emberplus.ClientList.Count & "}")))
            Else
                json.Add(New JObject(New JProperty("emberplus", "{""enabled"":""" & RaldaLia.useEmberPlus & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":""0""}")))
            End If

            Dim summary = Helpers.GetPathfinderSyncGroupSummary(RaldaLia.PFCoreSyncGroups)
            json.Add(New JObject(New JProperty("pfCoreSyncGroupsSummary", GetJSONObjectParseErrors(summary))))

            ' The receiver summary counts, for each receiver type, how many receivers exist, how
            ' many are connected and how many are not. Types named httpServer in any letter case
            ' are left out. The web server is added separately after the grouping.
            Dim receivers As List(Of IDataChannelReceive) = RaldaLia.luaEngine.GetReceivers
            Dim groupedReceivers = receivers.GroupBy(Function(r) r.Type).
                       Where(Function(g) Not String.Equals(g.Key, "httpServer", StringComparison.OrdinalIgnoreCase)).
                       Select(Function(g)
                                  Dim total = g.Count()
                                  Dim connected = g.Count(Function(r) r.IsConnected)
                                  ' The disconnected count is clamped so it never goes below 0.
                                  Dim disconnected = Math.Max(0, total - connected)

                                  Dim Dname As String = ""

                                  ' Known types get a display name, and unknown types keep their
                                  ' raw Type string. For example, 3 tcpclient receivers with 2
                                  ' connected give Type "TCP Client", Total 3, Connected 2 and
                                  ' Disconnected 1.
                                  Select Case g.Key.ToLower

                                      Case "udp"
                                          Dname = "UDP Server"
                                          ' UDP receivers report no disconnected count, because a
                                          ' UDP listener has no peer connection.
                                          disconnected = 0
                                      Case "tcpserver"
                                          Dname = "TCP Server"
                                          ' For TCP servers, Connected is the total number of
                                          ' clients across all TCP servers, not the number of
                                          ' receivers. One server with 4 clients therefore gives
                                          ' Total 1, Connected 4 and Disconnected 0.
                                          connected = TcpRxServerDataChannel.TotalConnectedClients
                                          disconnected = 0
                                      Case "tcpclient"
                                          Dname = "TCP Client"
                                      Case "pfcoreclient"
                                          Dname = "PathfinderCore Client"
                                      Case "eventtimer"
                                          Dname = "Event Timer"
                                      Case "filewatcher"
                                          Dname = "File Watcher"
                                      Case "axia"
                                          Dname = "Axia"
                                      Case Else
                                          Dname = g.Key
                                  End Select

                                  Return New JObject(
                                          New JProperty("Type", Dname),
                                          New JProperty("Total", total),
                                          New JProperty("Connected", connected),
                                          New JProperty("Disconnected", disconnected)
                                      )
                              End Function).
                       ToList()

            ' The web server counts the current sessions on the "/" websocket service and reports
            ' that figure as both Total and Connected.
            groupedReceivers.Add(New JObject(
                                New JProperty("Type", "Webserver"),
                                New JProperty("Total", httpsv.WebSocketServices.Item("/").Sessions.Count),
                                New JProperty("Connected", httpsv.WebSocketServices.Item("/").Sessions.Count),
                                New JProperty("Disconnected", 0)))

            ' The control protocol is summarised the same way, from its ConnectedClients array.
            groupedReceivers.Add(New JObject(
                          New JProperty("Type", "DM Control Protocol"),
                          New JProperty("Total", RaldaLia.ControlProtocol.ConnectedClients.Length),
                          New JProperty("Connected", RaldaLia.ControlProtocol.ConnectedClients.Length),
                          New JProperty("Disconnected", 0)))

            ' The list of JObjects is wrapped in a JArray so that this value, unlike the
            ' serialized entries, stays a JSON array inside the reply.
            json.Add(New JObject(New JProperty("dataReceiverSummary", New JArray(groupedReceivers))))


            ' JToken.ToString writes indented JSON. OnHttpRequest sends it as UTF-8 with content
            ' type application/json.
            Return json.ToString
        Catch err As Exception
            logger.Error(err.Message)
            ' Only the exception message is logged. With a Nothing body and no page, OnHttpRequest
            ' turns its default 200 status into 500.
            Return Nothing
        End Try

    End Function

End Class
