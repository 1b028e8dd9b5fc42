' Turns data-channel events from the Lua engine into JSON pushed to the web UI over the WebSocket
' service at "/", and writes a few fixed HTTP replies straight to a response stream. Status
' handlers wrap the sending channel, serialised by GetJSONObjectParseErrors, in a one-element
' JArray keyed by channel kind and pass it to BroadcastMessage. Handlers for connection-count
' changes also call SendDataReceiverSummary, which rebuilds per-type totals. Data-received
' handlers forward the bytes, length and sender id to RaldaLia.ProcessAPIReceive.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Text
Imports System.IO
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Threading
Imports LuaEngine
Imports log4net
Imports MailKit
Imports LiteDB
Imports WebSocketSharp
Imports WebSocketSharp.Net
Imports WebSocketSharp.Server
Imports System.IO.Compression
Imports RulesEngine
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports HtmlAgilityPack
Imports System.ComponentModel
Imports System.DirectoryServices.ActiveDirectory
Imports System.Management

Partial Public Class Http
    Public settings As RaldaLiaService.RemoteServerSettings
    ''' <summary>
    ''' Read only by buildJsonArray_licence to choose which licence reply to send.
    ''' </summary>
    Public isLicenced As Boolean
    Public debug As String

    Public Sub SendDataReceiverSummary()
        ' A channel's last status change may come after the web server stopped.
        If Not httpsv.IsListening Then Return
        Dim receivers = RaldaLia.luaEngine.GetReceivers()


        ' Receivers are grouped by their Type string, and the httpServer group is dropped
        ' case-insensitively; web sessions are counted separately below from the WebSocket service
        ' instead.
        Dim summary = receivers _
            .GroupBy(Function(r) r.Type) _
            .Where(Function(g) (Not String.Equals(g.Key, "httpServer", StringComparison.OrdinalIgnoreCase))) _
            .Select(Function(g)
                        Dim total = g.Count
                        Dim connected = g.Count(Function(r) r.IsConnected)
                        ' Clamped at zero, e.g. Total 3 with Connected 3 gives 0, never a negative
                        ' count.
                        Dim disconnected = Math.Max(0, total - connected)

                        Dim typeName As String
                        ' The key is lowercased before matching, so "TcpServer" and "tcpserver"
                        ' get the same label; unknown types keep their raw key as the label.
                        Select Case g.Key.ToLower

                            Case "udp"
                                typeName = "UDP Server"
                                ' A UDP group always reports zero disconnected, while Connected
                                ' still counts receivers whose IsConnected is true.
                                disconnected = 0
                            Case "tcpserver"
                                typeName = "TCP Server"
                                ' Connected is replaced by a shared count of clients across all
                                ' TCP servers, e.g. two servers holding 5 clients report Total 2,
                                ' Connected 5, Disconnected 0.
                                connected = TcpRxServerDataChannel.TotalConnectedClients
                                disconnected = 0
                            Case "tcpclient"
                                typeName = "TCP Client"
                            Case "pfcoreclient"
                                typeName = "PathfinderCore Client"
                            Case "eventtimer"
                                typeName = "Event Timer"
                            Case "filewatcher"
                                typeName = "File Watcher"
                            Case "axia"
                                typeName = "Axia"
                            Case Else
                                typeName = g.Key
                        End Select
    
                        Return New JObject(
            New JProperty("Type", typeName),
            New JProperty("Total", total),
            New JProperty("Connected", connected),
            New JProperty("Disconnected", disconnected)
        )
                    End Function) _
    .ToList()

        ' Treat each web UI session as a “client”
        Dim statsWebInstances = httpsv.WebSocketServices("/").Sessions.Count
        ' Each WebSocket session counts as connected, so Total and Connected are equal here.
        summary.Add(New JObject(
            New JProperty("Type", "Webserver"),
            New JProperty("Total", statsWebInstances),
            New JProperty("Connected", statsWebInstances),
            New JProperty("Disconnected", 0)
        ))

        ' Total Control Protocol clients
        Dim controlProtocolClients = If(RaldaLia.ControlProtocol?.ConnectedClients.Length, 0)
        ' The null-conditional gives 0 when no control protocol exists.
        summary.Add(New JObject(
         New JProperty("Type", "DM Control Protocol"),
         New JProperty("Total", controlProtocolClients),
         New JProperty("Connected", controlProtocolClients),
         New JProperty("Disconnected", 0)
        ))

        ' Wrap in JArray and broadcast
        Dim updateData = New JArray()
        ' The broadcast payload has the shape
        ' [{"dataReceiverSummary":[{Type,Total,Connected,Disconnected},...]}].
        updateData.Add(New JObject(New JProperty("dataReceiverSummary", summary)))
        httpsv.WebSocketServices("/").Sessions.Broadcast(updateData.ToString())
    End Sub

    Private Function GetClientKeys(ccextend As ExtendedCookie)
        ' Non-admins or users who are not logged in get Nothing instead of a JSON string.
        If checkIsLoggedInandAdmin(ccextend) Then
            Dim col As LiteDB.ILiteCollection(Of apiuser) = db.GetCollection(Of apiuser)("apiusers")
            ' The query skips 0 and takes at most 100 users; sorting by ClientID happens in memory
            ' afterwards, so only those 100 are ordered.
            Dim Findresults As IEnumerable(Of apiuser) = col.Find(Query.All(Query.Descending), 0, 100)


            Dim sortedUsers = Findresults.OrderBy(Function(x) x.ClientID)

            ' Each user is copied into an explicit object with five fields, so no other apiuser
            ' properties reach the output.
            Dim outputArray As New JArray
            For i As Integer = 0 To sortedUsers.Count - 1
                Dim jo As New JObject
                jo.Add("_guid", sortedUsers(i)._guid)
                jo.Add("Id", sortedUsers(i).Id)
                jo.Add("ClientID", sortedUsers(i).ClientID)
                jo.Add("Read", sortedUsers(i).Read)
                jo.Add("Write", sortedUsers(i).Write)
                outputArray.Add(jo)

            Next

            ' The error handler marks each serialisation error handled, so a failing member is
            ' skipped instead of aborting the whole reply.
            Return JsonConvert.SerializeObject(outputArray, Formatting.Indented, New JsonSerializerSettings With {
                .ContractResolver = New IgnoreGuidsResolver(),
                .Error = Function(serializer, err)
                             err.ErrorContext.Handled = True
                             Return Nothing
                         End Function
            })

        End If
        Return Nothing
    End Function
    Private Function buildJsonArray_Logs() As String

        Dim controlvalues As New JArray
        Dim lines As List(Of String) = Helpers.GetLogs()



        Dim ja As New JArray
        For i As Integer = 0 To lines.Count - 1
            ' Each log line becomes an object keyed by its index, e.g. lines "a","b" give
            ' [{"0":"a"},{"1":"b"}].
            ja.Add(New JObject(New JProperty(CStr(i), lines.Item(i))))
        Next


        controlvalues.Add(New JObject(
            New JProperty("Logs", ja)
                )
            )
        ' The final shape is [{"Logs":[...]}].
        Return controlvalues.ToString()

    End Function


    ''' <summary>
    ''' Shared by every status handler below: it returns a JSON string, so callers embed the channel
    ''' as a string value inside their JObject rather than as a nested object; errors are swallowed,
    ''' so members that fail to serialise are left out.
    ''' </summary>
    Public Shared Function GetJSONObjectParseErrors(ob As Object) As String


        Return JsonConvert.SerializeObject(ob, Formatting.Indented, New JsonSerializerSettings With {
            .ContractResolver = New IgnoreGuidsResolver(),
            .Error = Function(serializer, err)
                         err.ErrorContext.Handled = True
                         Return Nothing
                     End Function
        })

    End Function


    Private Function buildJsonArray_licence() As String


        Dim licenceresponse As String
        ' Any exception while building the reply falls back to the unlicensed form.
        Try
            If isLicenced Then
                licenceresponse = (New JObject(
                 New JProperty("name", "")
                     )
                 ).ToString
            Else
                licenceresponse = (New JObject(
                 New JProperty("name", "Not License")
                     )
                 ).ToString
            End If
        Catch ex As Exception
            licenceresponse = (New JObject(
                 New JProperty("name", "Not License")
                     )
                 ).ToString
        End Try
        Return licenceresponse

    End Function
    ''' <summary>
    ''' Reply to a preflight OPTIONS request: 204 with the allowed methods, and the empty line ends
    ''' the header block.
    ''' </summary>
    Public Sub SendOptionsHeader(sw As StreamWriter)
        sw.WriteLine("HTTP/1.1 204 No Content")
        sw.WriteLine("Allow: OPTIONS, GET, DELETE, POST")
        sw.WriteLine("x-ec-custom-error: 1")
        sw.WriteLine()
    End Sub

    ''' <summary>
    ''' The headers go through sw and are flushed before the body goes through p, which keeps
    ''' headers ahead of the body when both writers wrap the same stream.
    ''' </summary>
    Private Sub sendSettingsFile(r As BinaryReader,
        filetoopen As String,
        p As BinaryWriter,
        sw As StreamWriter,
        font As Boolean,
        Optional contenttype As String = "")

        sw.WriteLine("HTTP/1.0 200 OK")
        sw.WriteLine("Content-Type: text/xml")
        sw.WriteLine("Content-Disposition: attachment; filename=""settings.xml""")
        sw.WriteLine("Connection: close")
        sw.WriteLine("")
        sw.Flush()

        ' The whole file is read into memory; if reading fails, the headers have already been
        ' flushed.
        Dim bytes = System.IO.File.ReadAllBytes(filetoopen)
        p.Write(bytes)
        p.Flush()

        r.Close()


    End Sub

    Private Sub sendDebug(r As BinaryReader,
        text As String,
        p As BinaryWriter,
        sw As StreamWriter,
        font As Boolean,
        Optional contenttype As String = "")

        sw.WriteLine("HTTP/1.0 200 OK")
        sw.WriteLine("Content-Type: text/xml")
        sw.WriteLine("Content-Disposition: attachment; filename=""debug.txt""")
        sw.WriteLine("Connection: close")
        sw.WriteLine("")
        sw.Flush()

        ' Encoding.Unicode is UTF-16 little-endian, so each character takes two bytes, e.g. "ok"
        ' writes 4 bytes.
        Dim bytes = Encoding.Unicode.GetBytes(text)
        p.Write(bytes)
        p.Flush()

        r.Close()


    End Sub

    ''' <summary>
    ''' This and the next two sync handlers send the same pfCoreSyncGroups message, whatever the
    ''' event args hold.
    ''' </summary>
    Private Sub syncDataReceiverStatusChanged(sender As Object, args As SyncStatusChangedEventArgs)

        Dim controlvalues As New JArray
        controlvalues.Add(New JObject(New JProperty("pfCoreSyncGroups", GetJSONObjectParseErrors(sender))))
        BroadcastMessage(controlvalues.ToString)

    End Sub

    Private Sub syncDataReceiverSyncingStatusChanged(sender As Object, args As SyncStatusChangedEventArgs)
        Dim controlvalues As New JArray
        controlvalues.Add(New JObject(New JProperty("pfCoreSyncGroups", GetJSONObjectParseErrors(sender))))
        BroadcastMessage(controlvalues.ToString)
    End Sub

    Private Sub syncDataReceiverEnabledStatusChanged(sender As Object, args As SyncStatusChangedEventArgs)
        Dim controlvalues As New JArray
        controlvalues.Add(New JObject(New JProperty("pfCoreSyncGroups", GetJSONObjectParseErrors(sender))))
        BroadcastMessage(controlvalues.ToString)
    End Sub

    ''' <summary>
    ''' The sender is serialised under the "filewatcher" key.
    ''' </summary>
    Private Sub OnFileWatcherStatusChanged(ByVal sendObject As Object, ByVal args As FileWatcherChangedEventArgs)
        Dim controlvalues As New JArray
        controlvalues.Add(New JObject(New JProperty("filewatcher", GetJSONObjectParseErrors(sendObject))))
        BroadcastMessage(controlvalues.ToString)
        BroadcastMessage(controlvalues.ToString)
    End Sub


    ''' <summary>
    ''' The sender is late-bound, so it must expose an id member or the call fails at run time.
    ''' </summary>
    Private Sub ONMONITORDATARECEIVED(_sender As Object, x As LuaEngine.DataReceivedEventArgs)
        Me.RaldaLia.ProcessAPIReceive(x.Data, x.Length, _sender.id)
    End Sub

    Private Sub tcpDataReceiverStatusChanged(sender_ As Object, e_ As ConnectionStatusChangedEventArgs)
        ' The sender must be a TcpRxClientDataChannel, because TryCast yields Nothing otherwise;
        ' the summary is refreshed even when the channel is disposed.
        If Not TryCast(sender_, TcpRxClientDataChannel).IsDisposed Then
            Dim controlvalues As New JArray
            controlvalues.Add(New JObject(New JProperty("tcpclientdatareceiver", GetJSONObjectParseErrors(sender_))))
            BroadcastMessage(controlvalues.ToString)
        End If
        SendDataReceiverSummary()
    End Sub

    Private Sub RaldaLia_DataReceived_tcpServer(_sender As Object, x As LuaEngine.DataReceivedEventArgs)
        Me.RaldaLia.ProcessAPIReceive(x.Data, x.Length, _sender.id)
    End Sub

    Private Sub RaldaLia_DataReceived_pathfinderCore(sender_ As Object, x As LuaEngine.DataReceivedEventArgs)
        Me.RaldaLia.ProcessAPIReceive(x.Data, x.Length, sender_.id)
    End Sub
    ''' <summary>
    ''' On an enable or disable change, the channel state goes to the web UI, the log and
    ''' control-protocol clients, with the flag uppercased, e.g. ENABLED=TRUE.
    ''' </summary>
    Private Sub RaldaLia_DataReceived_pathfindertcpclient(sender_ As Object, x As EnabledStatusChangedEventArgs)
        Dim controlvalues As New JArray
        controlvalues.Add(New JObject(New JProperty("pathfindercoredatareceiver", GetJSONObjectParseErrors(sender_))))
        BroadcastMessage(controlvalues.ToString)
        RaldaLiaService.RaldaLia.logger.Info("STATUS PATHFINDERCORECLIENT." & TryCast(sender_, PathfinderCoreDataChannel).Id & " ENABLED=" & x.Enabled.ToString.ToUpper & vbNewLine)


        ' Skipped when no control protocol is running.
        RaldaLia.ControlProtocol?.BroadcastMessage("STATUS PATHFINDERCORECLIENT." & TryCast(sender_, PathfinderCoreDataChannel).Id & " ENABLED=" & x.Enabled.ToString.ToUpper & vbNewLine)

    End Sub

    Private Sub Pathfinder_SyncGroup_UpdateSyncGroup(sender_ As Object, x As UpdateSyncGroupEventArgs)
        ' DirectCast throws InvalidCastException if the sender is not the expected channel type.
        RaldaLia.HandleSyncGroupUpdate(DirectCast(sender_, PathfinderCoreDataChannel), x)
    End Sub

    Private Sub Pathfinder_SendToWebSockets(sender_ As Object, x As WebSocketSendEventArgs)
        ' The channel id goes along with the data so BroadcastPFCoreMessage can tag the message
        ' with its source.
        BroadcastPFCoreMessage(x.data, DirectCast(sender_, PathfinderCoreDataChannel).Id)
    End Sub

    Private Sub RaldaLia_DataReceived_axia(_sender As Object, x As LuaEngine.DataReceivedEventArgs)
        Dim controlvalues As New JArray
        ' Only the first Length bytes are decoded as ASCII, and the text goes out through a
        ' separate broadcast method instead of BroadcastMessage.
        controlvalues.Add(New JObject(New JProperty("axia", Encoding.ASCII.GetString(x.Data, 0, x.Length))))
        BroadcastAxiaMessage(controlvalues.ToString)
    End Sub
    Private Sub tcpserverStatusChanged(tcpclientObject As Object, tcpclientObjectArgs As ConnectedClientChangedEventArgs)

        Dim controlvalues As New JArray
        ' The server's state is broadcast before the summary so clients see the detail and the new
        ' totals together.
        controlvalues.Add(New JObject(New JProperty("tcpServer", GetJSONObjectParseErrors(tcpclientObject))))
        BroadcastMessage(controlvalues.ToString)
        SendDataReceiverSummary()
    End Sub

    ''' <summary>
    ''' Overloads the enabled-status handler of the same name; the argument type decides which one
    ''' an event binds to.
    ''' </summary>
    Private Sub RaldaLia_DataReceived_pathfindertcpclient(_sender As Object, x As LuaEngine.DataReceivedEventArgs)
        Me.RaldaLia.ProcessAPIReceive(x.Data, x.Length, _sender.id)
    End Sub

    Private Sub RaldaLia_DataReceived_tcpclient(_sender As Object, x As LuaEngine.DataReceivedEventArgs)
        Me.RaldaLia.ProcessAPIReceive(x.Data, x.Length, _sender.id)
    End Sub
End Class
