Imports System.Text
Imports log4net
Imports Newtonsoft.Json.Linq
Imports System.Net.Sockets
''' <summary>
''' Each instance serves one accepted TCP client that speaks a line-based text command protocol. It
''' registers itself in the two shared client tables, reads asynchronously, cuts the input into
''' CRLF-terminated lines and dispatches each line by its first word. Events report connects and
''' disconnects, and they pass JSON text to the websocket side.
''' </summary>
Public Class tcpControl
    Private _client As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' Receive buffer sized in Start to ReceiveBufferSize. Every BeginRead reuses it, so each
    ''' read's bytes are decoded before the next read is issued.
    ''' </summary>
    Private data As Byte()
    ''' <summary>
    ''' Shared event, so one handler sees connects from every instance.
    ''' </summary>
    Public Shared Event whocon(ByVal whoConnected As String)
    Public Shared Event whodiscon(ByVal whoDisconnected As String)
    Public Event WebsocketSend(ByVal str As String)
    Public messageReceived As String
    Public whoDisconnected As String
    Public whoConnected As String
    ''' <summary>
    ''' Set only by a successful LOGIN. SET, ADD, DEL, SUB and UNSUB check it, but GET does not.
    ''' </summary>
    Public whologgedin As Boolean
    ''' <summary>
    ''' Becomes True once a non-empty line arrives and is never reset in this class.
    ''' </summary>
    Public is_crlf As Boolean
    Private _clientIP As String
    ' The text after the last CRLF read, which the next read completes.
    Private pending As String = ""
    Public id As String = System.Guid.NewGuid.ToString
    Public port As Integer
    Public log As ILog
    Public Event raiseWebRefresh()
    ''' <summary>
    ''' Keyed by the remote endpoint text ("address:port"). Hashtable.Add throws ArgumentException
    ''' on a duplicate key, so a second registration under the same endpoint fails in the
    ''' constructor.
    ''' </summary>
    Public Shared AllConnectedClients As New System.Collections.Hashtable
    ''' <summary>
    ''' Same clients as AllConnectedClients, but kept in connection order. The loops below walk this
    ''' list by index.
    ''' </summary>
    Public Shared AllConnectedClientList As New System.Collections.Generic.List(Of tcpControl)
    Public dmorph As RaldaLia
    ''' <summary>
    ''' Registers the client at once, so the count sent by Start already includes it.
    ''' </summary>
    Public Sub New(ByVal client As System.Net.Sockets.TcpClient, ByVal port As Integer, ByVal log As ILog, ByVal dmorph As RaldaLia)

        Me.port = port
        Me.dmorph = dmorph
        Me.log = log
        _client = client
        ' This "address:port" text is the same form that disconnectConnected4010Client rebuilds
        ' from its ip and port arguments.
        _clientIP = client.Client.RemoteEndPoint.ToString
        ' Both shared lists are changed and read under a lock on AllConnectedClientList.
        SyncLock AllConnectedClientList
            AllConnectedClients.Add(_clientIP, Me)
            AllConnectedClientList.Add(Me)
        End SyncLock
        whoConnected = _clientIP
        whologgedin = False

    End Sub

    ''' <summary>
    ''' Must follow New. It announces the client, sends the current client count to the websocket
    ''' side, then starts the read chain. Example: for the first client the JSON carries
    ''' connectedclients 1.
    ''' </summary>
    Public Sub Start()
        RaiseEvent whocon(whoConnected)

        ' The csControl property holds a string of escaped JSON text, not a nested object, so
        ' receivers must parse it a second time.
        Dim outdata As New Newtonsoft.Json.Linq.JArray From {
            New Newtonsoft.Json.Linq.JObject From {
                New JProperty("csControl", "{""port"":" & port & ", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & AllConnectedClientList.Count & "}")
            }
        }
        RaiseEvent WebsocketSend(outdata.ToString)

        data = New [Byte](0 To _client.ReceiveBufferSize - 1) {}


        ' ReceiveMessage runs when data arrives. It issues the next BeginRead itself, so at most
        ' one read is outstanding per client.
        _client.GetStream().BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    ''' <summary>
    ''' Read callback. A zero-byte read handles a peer close and ends the chain. Otherwise it
    ''' processes the complete lines and re-arms the read. If Connected is already False, nothing is
    ''' re-armed and the chain stops without an event.
    ''' </summary>
    Public Sub ReceiveMessage(ByVal ar As IAsyncResult)
        Try
            If _client.Connected Then
                Dim add As System.Net.IPAddress
                Dim bytesRead As Integer
                SyncLock _client.GetStream
                    ' EndRead returns the byte count, and 0 means the peer closed the connection
                    ' in an orderly way.
                    bytesRead = _client.GetStream.EndRead(ar)
                End SyncLock
                If (bytesRead < 1) Then
                    'The client has disconnected from the server
                    _client.Close()
                    whoDisconnected = _clientIP

                    SyncLock AllConnectedClientList
                        AllConnectedClients.Remove(_clientIP)
                        'search the list for this client
                        For i As Integer = 0 To AllConnectedClientList.Count - 1
                            ' Entries are matched by endpoint text. Exit For after RemoveAt keeps
                            ' the index loop from running past the shortened list.
                            If AllConnectedClientList(i)._clientIP = _clientIP Then
                                AllConnectedClientList.RemoveAt(i)
                                Exit For
                            End If
                        Next
                    End SyncLock
                    _clientIP = Nothing
                    RaiseEvent whodiscon(whoDisconnected)

                    ' Built after the removal, so the count no longer includes this client.
                    Dim outdata As New Newtonsoft.Json.Linq.JArray From {
            New Newtonsoft.Json.Linq.JObject From {
                New JProperty("csControl", "{""port"":" & port & ", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & AllConnectedClientList.Count & "}")
            }
        }
                    RaiseEvent WebsocketSend(outdata.ToString)

                    ' Returning here skips the BeginRead below, which ends this client's read
                    ' chain.
                    Return
                Else
                    'Received a message
                    'this is where you would process the messages being sent
                    log.Info("[TCP CONTROL RX]:" & Encoding.UTF8.GetString(data, 0, bytesRead))

                    ' Example: pending "GET SER" plus a read of "VERSTATUS" CRLF "SET X" splits
                    ' into "GET SERVERSTATUS" and "SET X". The first is processed and "SET X"
                    ' waits. When a read ends with CRLF the last piece is "", so pending empties.
                    Dim messageReceivedArr = Split(pending & System.Text.Encoding.UTF8.GetString(data, 0, bytesRead), vbCrLf)
                    ' A command split over two reads waits for its CRLF.
                    pending = messageReceivedArr.Last
                    ' Takes all pieces except the last, which is kept in pending.
                    For Each message In messageReceivedArr.Take(messageReceivedArr.Length - 1)

                        ' Removes stray lone CR or LF characters that the CRLF split left inside a
                        ' line.
                        message = message.Replace(vbCr, "").Replace(vbLf, "")
                        If message <> "" Then
                            is_crlf = True
                        End If


                        Try
                            ' The server-side local address is parsed and re-formatted, then
                            ' passed along with the remote endpoint text.
                            add = System.Net.IPAddress.Parse(CType(_client.Client.LocalEndPoint, System.Net.IPEndPoint).Address.ToString())

                            '--- process the message
                            ProcessMessage(message, _clientIP, add.ToString)
                        Catch ex As Exception

                        End Try
                    Next

                End If
                ' Uses the same stream lock as SendMessage, so re-arming the read and writing a
                ' reply do not overlap.
                SyncLock _client.GetStream
                    If _client.Connected Then
                        _client.GetStream().BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ' A failed read (a reset link) ends the client as a close does.
            SyncLock AllConnectedClientList
                ' The Contains test lets only a still-registered client be torn down here. After
                ' purge or disconnect has removed it, a failing read raises no second whodiscon.
                If AllConnectedClientList.Contains(Me) Then
                    log.Info("[TCP CONTROL] Connection lost - " & whoConnected & " - " & ex.Message)
                    stop_server()
                    whoDisconnected = whoConnected
                    RaiseEvent whodiscon(whoDisconnected)
                End If
            End SyncLock
        End Try
    End Sub



    ''' <summary>
    ''' ASCII encoding turns non-ASCII characters into '?'. Write errors are swallowed, so callers
    ''' get no sign of failure.
    ''' </summary>
    Public Sub SendMessage(ByVal message As String)
        Try
            SyncLock _client.GetStream
                Dim networkStream As NetworkStream = _client.GetStream()
                Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(message)
                If _client.Connected Then
                    log.Info("[TCP CONTROL TX] - " & _client.Client.RemoteEndPoint.ToString & " - " & Encoding.UTF8.GetString(sendBytes, 0, sendBytes.Length))

                    networkStream.Write(sendBytes, 0, sendBytes.Length)
                    networkStream.Flush()
                End If
            End SyncLock

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Closes and unregisters every client and raises whodiscon for each, then empties the list.
    ''' This is an instance method, but it acts on all clients and overwrites this instance's
    ''' whoDisconnected.
    ''' </summary>
    Public Sub purgeConnected4010Client()
        SyncLock AllConnectedClientList
            For i As Integer = 0 To AllConnectedClientList.Count - 1
                Dim control As tcpControl = AllConnectedClientList(i)
                Try
                    control._client.Close()
                    AllConnectedClients.Remove(control._clientIP)
                    whoDisconnected = control._clientIP
                    RaiseEvent whodiscon(whoDisconnected)
                Catch ex As Exception

                End Try

            Next
            AllConnectedClientList.Clear()
        End SyncLock

    End Sub
    Public Sub disconnectConnected4010Client(ByVal ip As String, ByVal port As String)
        SyncLock AllConnectedClientList
            For i As Integer = 0 To AllConnectedClientList.Count - 1
                Dim control As tcpControl = AllConnectedClientList(i)

                If control.whoConnected = ip & ":" & port Then
                    control._client.Close()
                    AllConnectedClients.Remove(ip & ":" & port)
                    AllConnectedClientList.RemoveAt(i)
                    whoDisconnected = control.whoConnected
                    RaiseEvent whodiscon(whoDisconnected)
                    Exit For
                End If


            Next
        End SyncLock

    End Sub
    ''' <summary>
    ''' Shared sender for all clients. With subclass left empty, msg is written as given, with no
    ''' CRLF added and no logging.
    ''' </summary>
    Public Shared Sub broadcastmessage(ByVal msg As String, Optional ByVal subclass As String = "")
        SyncLock AllConnectedClientList
            For i As Integer = 0 To AllConnectedClientList.Count - 1
                Try
                    Dim control As tcpControl = AllConnectedClientList(i)
                    Dim _tcpClient As TcpClient
                    If Not subclass = "" And Not control.GetType.GetProperty(subclass) Is Nothing Then


                        If control.GetType.GetProperty(subclass).GetValue(control) Then
                            _tcpClient = control._client
                            Dim ar As Object = Nothing
                            Dim tmp = msg.Replace("SUB ENCODER_", "")
                            tmp = Left(tmp, 1)
                            If ar?.contains(tmp) Then

                                Dim networkStream As NetworkStream = _tcpClient.GetStream()
                                Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(msg)

                                control.log.Info("[TCP CONTROL TX] - " & control._client.Client.RemoteEndPoint.ToString & " - " & Encoding.UTF8.GetString(sendBytes, 0, sendBytes.Length))

                                networkStream.Write(sendBytes, 0, sendBytes.Length)
                                networkStream.Flush()

                            End If
                        End If

                    Else
                        ' Disconnected clients are skipped. A failure on one client is swallowed,
                        ' so the remaining clients are still written to.
                        _tcpClient = control._client
                        If _tcpClient.Connected Then

                            Dim networkStream As NetworkStream = _tcpClient.GetStream()
                            Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(msg)
                            networkStream.Write(sendBytes, 0, sendBytes.Length)
                            networkStream.Flush()
                        End If
                    End If

                Catch ex As Exception

                End Try


            Next
        End SyncLock

    End Sub
    ''' <summary>
    ''' Shared object locked by ProcessMessage, so lines from all clients are handled one at a time.
    ''' </summary>
    Public Shared wait_aSec As String = ""
    ''' <summary>
    ''' The first space-separated word picks the handler, and the handler receives the whole line.
    ''' Verbs are case-sensitive, so "get" gets "ERROR IN COMMAND". Any exception inside becomes
    ''' that same reply.
    ''' </summary>
    Public Sub ProcessMessage(ByVal str As String, ByVal theIP As String, ByVal ip As String)
        Try

            Dim strArray() As String
            strArray = Split(str, " ")
            SyncLock wait_aSec

                ' A line starting with a space has an empty first word and gets no reply. Exit Sub
                ' still releases the SyncLock.
                If strArray(0) = "" Then
                    Exit Sub
                End If


                If strArray(0) = "LOGIN" Then
                    ' LOGIN <user> <password>: a user of the service's database, with its stored password.
                    If strArray.Count > 2 AndAlso Helpers.IsStoredUserPassword(dmorph.db, strArray(1), strArray(2)) Then
                        Me.whologgedin = True
                        SendMessage("USER LOGGED IN" & vbCrLf)
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If


                ElseIf strArray(0) = "SET" Then


                    If Me.whologgedin Then
                        If Not process_set_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If


                ElseIf strArray(0) = "ADD" Then

                    If Me.whologgedin Then
                        If Not process_add_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If


                ElseIf strArray(0) = "DEL" Then

                    If Me.whologgedin Then
                        If Not process_del_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If

                ElseIf strArray(0) = "GET" Then

                    ' Readable without logging in.
                    If Not process_get_messages(str) Then
                        SendMessage("ERROR IN COMMAND" & vbCrLf)
                    End If

                ElseIf strArray(0) = "SUB" Then

                    If Me.whologgedin Then
                        If Not process_sub_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If

                ElseIf strArray(0) = "UNSUB" Then

                    If Me.whologgedin Then
                        If Not process_unsub_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                    End If

                Else
                    SendMessage("ERROR IN COMMAND" & vbCrLf)
                End If


            End SyncLock
        Catch ex As Exception
            SendMessage("ERROR IN COMMAND" & vbCrLf)
        End Try

    End Sub
    ''' <summary>
    ''' Closes the socket and unregisters this instance but raises no event. ReceiveMessage's
    ''' failure path raises whodiscon right after calling it.
    ''' </summary>
    Public Sub stop_server()
        _client.Close()
        SyncLock AllConnectedClientList
            AllConnectedClients.Remove(_clientIP)
            AllConnectedClientList.Remove(Me)
        End SyncLock

    End Sub
    Private Function process_del_messages(ByVal str As String) As Boolean
        Dim deleted As Integer = 0
        Dim str_list As String = ""
        If str_list.Contains("=") Then
            Dim playerid As String = Strings.Left(str_list, str_list.IndexOf("=")).Trim
        End If


        If deleted Then
            Return True
        Else
            Return False
        End If

    End Function
    Private Function process_add_messages(ByVal str As String) As Boolean

        Dim added As Integer = 0
        Dim str_list As String = ""
        If str_list.Contains("=") Then
            Dim playerid As String = Strings.Left(str_list, str_list.IndexOf("=")).Trim
        End If


        If added Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' A line containing the data-channel prefix is handed to process_pfcore_commands. Otherwise
    ''' "SET " is removed and each comma-separated item is matched by the name before '='. Unknown
    ''' names are ignored. Success needs at least one known name, and only then is a refresh request
    ''' sent to the websocket side.
    ''' </summary>
    Private Function process_set_messages(ByVal str As String) As Boolean



        Dim success As Boolean = False

        If str.Contains("SET PATHFINDERCORECLIENT_") Then
            If process_pfcore_commands(str) Then
                Return True
            Else
                Return False
            End If

        End If

        Dim curVal_str As String = str.Replace("SET ", "").Trim
        Dim new_str() = Split(curVal_str, ",")
        Dim newstatus(new_str.Count) As String
        For i As Integer = 0 To new_str.Count - 1
            Dim paramName As String
            If new_str(i).Contains("=") Then
                paramName = Strings.Left(new_str(i), new_str(i).IndexOf("=")).Trim
            Else
                paramName = new_str(i)
            End If

            Select Case paramName
                Case "SERVERSTATUS"

                    ' A result of -1 flips between the two states checked below. Any other value
                    ' is stored as the new status.
                    Dim setState As Integer = Helpers.GetSetState(new_str(i), "SERVERSTATUS")
                    If setState = -1 Then
                        If dmorph.redundantServer.Status = MivoTec.ServerStatus.Alt_Active_Main_Inactive Then
                            dmorph.redundantServer.Status = MivoTec.ServerStatus.Main_Active_Alt_Inactive
                        Else
                            dmorph.redundantServer.Status = MivoTec.ServerStatus.Alt_Active_Main_Inactive
                        End If

                    Else
                        dmorph.redundantServer.Status = setState
                    End If

                    success = True
                Case "SERVERCONTROLMODE"
                    ' Enum.Parse throws on a name it does not recognise, and ProcessMessage turns
                    ' that into "ERROR IN COMMAND".
                    dmorph.redundantServer.ControlMode = System.Enum.Parse(GetType(MivoTec.ControlMode), Helpers.GetSetState(new_str(i), "SERVERCONTROLMODE").ToLower())

                    success = True

            End Select
        Next


        ' Sent only when at least one setting was applied.
        If success Then
            Dim outdata As New Newtonsoft.Json.Linq.JArray From {
                New Newtonsoft.Json.Linq.JObject From {
                    New JProperty("refreshsettings", "{""status"":""refreshsettings""}")
                }
            }
            RaiseEvent WebsocketSend(outdata.ToString)
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Each item has the form name_id.FIELD=value. Example: "X_7.ENABLED=True" yields channel id
    ''' "7", field ENABLED and value "True". Channels that are not found are skipped, and success
    ''' needs at least one change.
    ''' </summary>
    Private Function process_pfcore_commands(ByVal str As String) As Boolean
        Dim success As Boolean = False
        Dim curVal_str As String = str.Replace("SET ", "").Trim
        Dim new_str() = Split(curVal_str, ",")
        Dim newstatus(new_str.Length - 1) As String
        For i As Integer = 0 To new_str.Length - 1

            ' An item without '=' or '.' makes the index below throw, which ProcessMessage answers
            ' with "ERROR IN COMMAND".
            Dim fldVal() = new_str(i).Split("=")


            Dim fldStr = fldVal(0).Trim
            Dim fldV = fldVal(1).Trim

            Dim fldAr() = fldStr.Split(".")

            ' With no underscore, LastIndexOf gives -1, so +1 takes the whole name as the id.
            Dim vw = fldAr(0).Substring(fldAr(0).LastIndexOf("_") + 1)
            Select Case fldAr(1).ToUpper
                Case "ENABLED"
                    Dim chan = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = vw)
                    If chan Is Nothing Then
                        Continue For
                    End If
                    ' The value text goes through VB Boolean conversion, which accepts "True" or
                    ' "False" and throws on other text. If the channel is another type, TryCast
                    ' gives Nothing and the assignment throws.
                    TryCast(chan, LuaEngine.PathfinderCoreDataChannel).Enabled = fldV
                    success = True
                Case "LOGGING"
                    Dim chan = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = vw)
                    If chan Is Nothing Then
                        Continue For

                    End If
                    TryCast(chan, LuaEngine.PathfinderCoreDataChannel).Logging = fldV
                    success = True
            End Select

        Next
        If success Then
            Dim outdata As New Newtonsoft.Json.Linq.JArray From {
                New Newtonsoft.Json.Linq.JObject From {
                    New JProperty("refreshsettings", "{""status"":""refreshsettings""}")
                }
            }
            RaiseEvent WebsocketSend(outdata.ToString)
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Names are comma-separated, trimmed and matched exactly. Known ones are answered in request
    ''' order in a single "STATUS ..." CRLF line. Example: "GET SERVERSTATUS, FOO" replies "STATUS
    ''' SERVERSTATUS=n". SERVERSTATUS is sent as a number, while the other two are sent as
    ''' upper-case enum names.
    ''' </summary>
    Private Function process_get_messages(ByVal str As String) As Boolean
        Dim success As Boolean = False
        Dim curVal_str As String = str.Replace("GET ", "").Trim
        Dim new_str() = Split(curVal_str, ",")
        Dim newstatus(new_str.Count) As String
        For i As Integer = 0 To new_str.Count - 1
            Select Case new_str(i).Trim
                Case "SERVERSTATUS"
                    newstatus(i) = "SERVERSTATUS=" & dmorph.redundantServer.Status
                    success = True
                Case "SERVERCONTROLMODE"
                    newstatus(i) = "SERVERCONTROLMODE=" & System.Enum.GetName(GetType(MivoTec.ControlMode), dmorph.redundantServer.ControlMode).ToUpper
                    success = True
                Case "ALTSERVERCONNECTIONSTATUS"
                    newstatus(i) = "ALTSERVERCONNECTIONSTATUS=" & System.Enum.GetName(GetType(LuaEngine.ConnectionStatus), dmorph.redundantServer.AltServerConnectionStatus).ToUpper

                    success = True

            End Select
        Next

        Dim statusData As String = ""
        If new_str.Count > 0 Then
            For i As Integer = 0 To new_str.Count - 1

                ' Unknown names leave empty slots, which are skipped. Testing statusData rather
                ' than the index keeps a skipped first name from producing a leading comma.
                If Not newstatus(i) = "" Then
                    If statusData = "" Then
                        statusData = newstatus(i).ToUpper
                    Else

                        statusData = statusData & "," & newstatus(i).ToUpper
                    End If
                End If
            Next
        End If
        If Not statusData = "" Then
            SendMessage("STATUS " & statusData & vbCrLf)

        End If
        ' Returns False when no name was known, which makes ProcessMessage add an "ERROR IN
        ' COMMAND" reply.
        If success Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function process_sub_messages(ByVal str As String) As Boolean
        Dim success As Boolean = False

        Dim curVal_str As String = ""
        Dim new_str() = Split(curVal_str, ",")
        Dim newstatus(new_str.Count) As String
        For i As Integer = 0 To new_str.Count - 1
            Select Case new_str(i).Trim
            End Select
        Next

        Dim statusData As String = ""
        If new_str.Count > 0 Then
            For i As Integer = 0 To new_str.Count - 1

                If Not newstatus(i) = "" Then
                    If i = 0 Then
                        statusData = newstatus(i).ToUpper
                    Else

                        statusData = statusData & "," & newstatus(i).ToUpper
                    End If
                End If
            Next
        End If
        If Not statusData = "" Then

        End If
        If success Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function process_unsub_messages(ByVal str As String) As Boolean
        Dim success As Boolean = False
        Dim curVal_str As String
        Dim new_str() As String
        Dim param As Object = Nothing

        If param Is Nothing Then
            Return False
        End If
        curVal_str = str.Replace("UNSUB ENCODER_" & param.playerid & ".", "").Trim

        new_str = Split(curVal_str, ",")
        Dim newstatus(new_str.Count) As String
        For i As Integer = 0 To new_str.Count - 1
            Select Case new_str(i).Trim
            End Select
        Next

        Dim statusData As String = ""
        If new_str.Count > 0 Then
            For i As Integer = 0 To new_str.Count - 1

                If Not newstatus(i) = "" Then
                    If i = 0 Then
                        statusData = newstatus(i).ToUpper
                    Else

                        statusData = statusData & "," & newstatus(i).ToUpper
                    End If
                End If
            Next
        End If
        If Not statusData = "" Then

        End If
        If success Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
