Imports System.Security.Cryptography.X509Certificates
Imports LuaEngine
Imports WebSocketSharp.Server

Partial Public Class Http

    ''' <summary>
    ''' Starts the web server on port (HTTPS with the certificate file when useSsl is set), with
    ''' the websocket services "/" and "/pfCoreClient", the request handling and the CPU broadcast.
    ''' A web client that opens "/" is sent the data-receiver summary.
    ''' </summary>
    Public Sub Start(Optional certPath As String = "", Optional certPass As String = "")
        httpsv = New HttpServer(port, useSsl)
        If useSsl Then httpsv.SslConfiguration.ServerCertificate = New X509Certificate2(certPath, certPass)
        httpsv.AddWebSocketService(Of raldaliasocket)("/")
        httpsv.AddWebSocketService(Of pfcoresocket)("/pfCoreClient", Function() New pfcoresocket(RaldaLia))
        AddHandler httpsv.OnGet, AddressOf OnHttpRequest
        AddHandler httpsv.OnPost, AddressOf OnHttpRequest
        AddHandler raldaliasocket.ClientConnected, AddressOf OnWebClientConnected
        httpsv.Start()
        StartCpuBroadcast()
    End Sub

    Private Sub OnWebClientConnected(senderId As String)
        If httpsv Is Nothing OrElse Not httpsv.IsListening Then Return
        Try
            SendDataReceiverSummary()
        Catch ex As Exception
            logger?.Error("Data receiver summary - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Joins a data channel's or a sync group's events to this server's handlers: status changes go
    ''' to the web clients, received data to the rules (ProcessAPIReceive) and an Axia node's to the
    ''' web clients that asked for it, Pathfinder Core updates to the sync groups and its browse tree
    ''' to the /pfCoreClient sessions of that receiver.
    ''' </summary>
    Public Sub JoinHandlers(source As Object)
        If TypeOf source Is PathfinderSyncGroup Then
            Dim group = DirectCast(source, PathfinderSyncGroup)
            AddHandler group.SyncStatusChanged, AddressOf syncDataReceiverStatusChanged
            AddHandler group.SyncingStatusChanged, AddressOf syncDataReceiverSyncingStatusChanged
            AddHandler group.EnabledStatusChanged, AddressOf syncDataReceiverEnabledStatusChanged
        End If
        If TypeOf source Is TcpRxClientDataChannel Then
            AddHandler DirectCast(source, TcpRxClientDataChannel).ConnectionStatusChanged, AddressOf tcpDataReceiverStatusChanged
        End If
        If TypeOf source Is AxiaRxDataChannel Then
            AddHandler DirectCast(source, AxiaRxDataChannel).DataReceived, AddressOf RaldaLia_DataReceived_axia
        End If
        If TypeOf source Is PathfinderCoreDataChannel Then
            Dim pf = DirectCast(source, PathfinderCoreDataChannel)
            AddHandler pf.OnEnabledStatusChanged, AddressOf RaldaLia_DataReceived_pathfindertcpclient
            AddHandler pf.UpdateSyncGroups, AddressOf Pathfinder_SyncGroup_UpdateSyncGroup
            AddHandler pf.DataReceived, AddressOf RaldaLia_DataReceived_pathfinderCore
            AddHandler pf.SendToWebSockets, AddressOf Pathfinder_SendToWebSockets
        ElseIf TypeOf source Is TcpRxClientDataChannel Then
            AddHandler DirectCast(source, TcpRxClientDataChannel).DataReceived, AddressOf RaldaLia_DataReceived_tcpclient
        ElseIf TypeOf source Is TcpRxServerDataChannel Then
            AddHandler DirectCast(source, TcpRxServerDataChannel).ConnectedClientChanged, AddressOf tcpserverStatusChanged
            AddHandler DirectCast(source, TcpRxServerDataChannel).DataReceived, AddressOf RaldaLia_DataReceived_tcpServer
        ElseIf TypeOf source Is UdpRxDataChannel Then
            AddHandler DirectCast(source, UdpRxDataChannel).DataReceived, AddressOf ONMONITORDATARECEIVED
        ElseIf TypeOf source Is FileWatcherDataChannel Then
            AddHandler DirectCast(source, FileWatcherDataChannel).FileWatcherStatusChanged, AddressOf OnFileWatcherStatusChanged
        End If
    End Sub

End Class
