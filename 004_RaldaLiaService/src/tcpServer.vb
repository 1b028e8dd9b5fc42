Imports RaldaLiaPrototypes
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.DirectoryServices
Imports Newtonsoft.Json
Imports log4net
Imports LiteDB
Imports System.Security.Cryptography
Imports <xmlns:customNS="http://tempuri.org/">

Public Class tcpServer

    Public port As Integer
    Dim listener As TcpListener
    Public stop_server As Boolean = False

    Event RaiseFailure(ByVal port As Integer)
    Event WebsocketSend(ByVal str As String)
    Public Event RestartService()

    Public EPLicence As Licence

    Public datalogger As log4net.ILog
    Public log As ILog
    Public id As String = Guid.NewGuid().ToString()
    Public Shared all_servers As New List(Of tcpServer)
    Public listenbool As Boolean = False

    Public dmorph As RaldaLia

    Sub New(ByVal port As Integer, dmorph As RaldaLia)

        Me.port = port
        Me.dmorph = dmorph

        ' The id suffix gives each instance its own logger, and the file name carries the port and
        ' start time.
        log = log4net.LogManager.GetLogger("TCPControlAppender" & id)

        ' The console appender goes on the root logger once, not once per server.
        If Not log4net.LogManager.GetRepository().Configured Then log4net.Config.BasicConfigurator.Configure()

        Logger4net.SetLevel("TCPControlAppender" & id, "INFO")
        Dim TCPControlAppender = Logger4net.CreateFileAppender("TCPControlAppender_" & id, AppDomain.CurrentDomain.BaseDirectory & "\logs\tcpcontrol\tcpcontrolserver_" & port & "_" & DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".log")
        Logger4net.AddAppender2(log, TCPControlAppender)

        listener = New TcpListener(IPAddress.Any, port)

    End Sub

    ReadOnly Property ListenerCount() As Integer
        Get
            ' Counts the list shared by all instances.
            Return all_servers.Count
        End Get
    End Property

    Sub ChangePort(ByVal port As Integer)
        ' Set the port first, because RestartServer binds the new listener to Me.port.
        Me.port = port
        ClearPort()
    End Sub

    Sub Listen()
        ' This loop's own listener: ClearPort and StopListening replace the field before they stop
        ' it, so this loop then ends as an intended stop, not a failure.
        Dim current As TcpListener = listener

        Try

            listenbool = True
            current.Start()

        Catch ex As Exception

            log.Error("[TCP CONTROL] Listener Start Port Failure - " & ex.ToString)
            RaiseEvent RaiseFailure(port)
            ' Nothing to accept on: the loop below is skipped.
            listenbool = False

        End Try

        Try

            ' The flag is read only after AcceptTcpClient returns, so clearing it alone does not
            ' end a wait.
            While (listenbool)

                'wait for connections, once connection is made create new connection with the socket
                Dim tcpControlConn As New tcpControl(current.AcceptTcpClient, port, log, dmorph)
                AddHandler tcpControlConn.WebsocketSend, Sub(ByVal str As String)
                                                             RaiseEvent WebsocketSend(str)
                                                         End Sub
                tcpControlConn.Start()

            End While

        Catch ex As Exception

            If listener Is current Then
                log.Error("[TCP CONTROL] Port Failure - " & ex.ToString)
                RaiseEvent RaiseFailure(port)
            End If

        End Try

        ' Raised when Listen returns after an error or a cleared flag, not after a port change or stop.
        If listener Is current Then RaiseEvent RestartService()

    End Sub

    Sub ClearPort()
        Try

            ' Take the listener away, then clear the flag so the Listen loop ends. Stop makes a
            ' blocked AcceptTcpClient throw; its listener taken away, that thread ends quietly.
            Dim old As TcpListener = listener
            listener = Nothing
            listenbool = False
            old.Stop()
            ' RestartServer calls Listen, so this call blocks until the new listener stops.
            RestartServer()

        Catch ex As Exception

            log.Error("[TCP CONTROL] Close Port Failure - " & ex.ToString)

        End Try

    End Sub

    Sub RestartServer()

        Try

            listener = New TcpListener(IPAddress.Any, port)
            'perform listen
            Listen()

        Catch ex As Exception

            log.Error("[TCP CONTROL] Restart Port Failure - " & ex.ToString)

        End Try

    End Sub

    Sub StopListening()

        If (listener IsNot Nothing) Then

            Dim old As TcpListener = listener
            listener = Nothing
            old.Stop()
            old.Stop()
            old.Server.Close()

        End If

    End Sub

End Class
