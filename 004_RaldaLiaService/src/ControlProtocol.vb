Imports RaldaLiaPrototypes
Imports LuaEngine
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class ControlProtocol
    Implements IDataChannelReceive
    ''' <summary>
    ''' Zero means no port has been set, and Connect refuses to start until the Port setter has
    ''' stored a valid value.
    ''' </summary>
    Private _port As Int32 = 0
    Private _bindaddress As IPAddress = IPAddress.Any
    ''' <summary>
    ''' The single listener for this control port; Connect replaces it and Disconnect stops it,
    ''' which also ends the pending accept loop.
    ''' </summary>
    Private server As TcpListener
    ''' <summary>
    ''' Every access that reads or changes this list in this class goes through SyncLock clients
    ''' except the Count checks, because accept callbacks, connection-ended events and broadcasts
    ''' can touch it from different threads.
    ''' </summary>
    Public clients As New List(Of TcpRxClientDataChannel)
    Public Event ConnectedClientChanged As EventHandler(Of ConnectedClientChangedEventArgs)
    Public messageReceived, whoDisconnected, whoConnected As String
    ''' <summary>The clients that logged in: each client logs in for itself.</summary>
    Public whologgedin As New Concurrent.ConcurrentDictionary(Of TcpRxClientDataChannel, Boolean)
    ''' <summary>Per client, the text after its last line end, which the next read completes.</summary>
    Private pending As New Concurrent.ConcurrentDictionary(Of TcpRxClientDataChannel, String)
    ''' <summary>
    ''' The owning service object is left out when this channel is serialised to JSON; the command
    ''' handlers below reach the database, the redundant server state, the sync groups and the data
    ''' channels through it.
    ''' </summary>
    <JsonIgnore>
    Public dmorph As RaldaLia

    Public Sub New(ByVal dmorph As RaldaLia)
        Me.dmorph = dmorph
    End Sub

    ''' <summary>
    ''' Returns a snapshot array taken under the lock, so callers can enumerate remote endpoints
    ''' while clients keep connecting and disconnecting.
    ''' </summary>
    ReadOnly Property ConnectedClients As IPEndPoint()
        Get
            SyncLock clients
                Return clients.Select(Function(client) client.RemoteEndpoint).ToArray()
            End SyncLock
        End Get
    End Property

    Public Property IsConnected As Boolean Implements IDataChannelReceive.IsConnected

    Public Property Port As Integer Implements IDataChannelReceive.Port
        Set(ByVal value As Integer)
            ' Validation happens before anything is stored, so an invalid port throws and leaves
            ' both _port and a running listener untouched.
            If Not LuaEngine.Helpers.PortIsValid(value) Then
                Throw New ArgumentException("Port specified outside of valide range")
            End If
            _port = value
            ' A running listener is restarted at once on the new port; when not connected the
            ' value only takes effect on the next Connect.
            If IsConnected Then
                Disconnect()
                Connect()
            End If
        End Set
        Get
            Return _port
        End Get
    End Property

    Public Property BindAddress As IPAddress
        Set(ByVal value As IPAddress)
            ' Same pattern as Port: validate, store, then restart the listener only if it is
            ' already running so it rebinds to the new address.
            If Not LuaEngine.Helpers.AddressIsValid(value) Then
                Throw New ArgumentException("IPAddress is not valid")
            End If
            _bindaddress = value
            If IsConnected Then
                Disconnect()
                Connect()
            End If
        End Set
        Get
            Return _bindaddress
        End Get
    End Property

    Public ReadOnly Property Type As String Implements IDataChannelReceive.Type
        Get
            Return "tcpServer"
        End Get
    End Property

    Public Property Name As String Implements IDataChannelReceive.Name
    Public Property Id As Integer = -1 Implements IDataChannelReceive.Id

    Public Property LoggingEnabled As Boolean Implements IDataChannelReceive.LoggingEnabled

    Public Event DataReceived As EventHandler(Of DataReceivedEventArgs)
    Public Event NewClientConnected As EventHandler(Of TcpRxClientDataChannel)
    Private Event IDataChannelReceive_DataReceived As EventHandler(Of DataReceivedEventArgs) Implements IDataChannelReceive.DataReceived

    ''' <summary>
    ''' Starts listening and arms the first asynchronous accept; AcceptTcpClient then re-arms itself
    ''' after every connection, so one call keeps accepting until Disconnect stops the listener.
    ''' </summary>
    Public Sub Connect() Implements IDataChannelReceive.Connect
        ' This check sits outside the Try, so a missing port reaches the caller as an exception
        ' instead of being logged.
        If _port = 0 Then Throw New Exception("Port not set")
        Try
            ' Stopping an earlier listener first means calling Connect twice rebinds cleanly
            ' instead of leaving the old socket listening.
            If server IsNot Nothing Then
                server.Stop()
            End If

            ' IsConnected is raised before the listener starts so that, if Start fails, the
            ' Disconnect in the Catch block passes its IsConnected check and clears the server and
            ' client state.
            IsConnected = True
            server = New TcpListener(_bindaddress, _port)
            server.Start()
            server.BeginAcceptTcpClient(New AsyncCallback(AddressOf AcceptTcpClient), Nothing)
        Catch ex As Exception
            Disconnect()
            Engine.Logger?.Warn($"{ToString()} An exception occurred while configuring socket", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same text to every client still connected; clients whose channel reports not
    ''' connected are skipped without being removed here.
    ''' </summary>
    Public Sub BroadcastMessage(ByVal msg As String)
        If LoggingEnabled And clients.Count > 0 Then
            Engine.Logger?.Debug($"{ToString()} TX:{"ALL CLIENTS"} {msg}")
        End If

        SyncLock clients
            clients.ForEach(Sub(client) If client.IsConnected() Then client.Send(msg))
        End SyncLock
    End Sub
    ''' <summary>
    ''' Callback for each accepted socket: wraps it in a channel, wires its events, registers it,
    ''' starts it, then always tries to queue the next accept.
    ''' </summary>
    Private Sub AcceptTcpClient(ByVal ar As IAsyncResult)
        Try
            ' After Disconnect has stopped the listener this call throws; the first Catch logs it
            ' and the re-arm below fails too, which calls Disconnect again as a no-op because
            ' IsConnected is already False.
            Dim TcpClient As TcpClient = server.EndAcceptTcpClient(ar)
            Dim channel As New TcpRxClientDataChannel(TcpClient)

            ' Handlers are attached before channel.Connect so data, errors or an end raised as
            ' soon as the channel starts are all routed to this class.
            AddHandler channel.DataReceived, AddressOf RxClient_DataReceived
            AddHandler channel.ConnectionException, AddressOf RxClient_ConnectionException
            AddHandler channel.ConnectionEnded, AddressOf RxClient_ConnectionEnded
            SyncLock clients
                clients.Add(channel)
            End SyncLock
            channel.Connect()
            RaiseEvent NewClientConnected(Me, channel)

            If LoggingEnabled Then Engine.Logger?.Info($"{ToString()} Accepted connection from {channel.RemoteEndpoint.ToString}")
            ' The count is read outside the lock, so listeners get the number of clients at
            ' roughly the moment of this connection.
            RaiseEvent ConnectedClientChanged(Me, New ConnectedClientChangedEventArgs(clients.Count))
        Catch ex As Exception
            Engine.Logger?.Warn($"{ToString()} An exception occured while accepting connection", ex)
        End Try
        'Resume accepting connections
        Try
            ' Accepting continues even if handling this connection failed; only a failure to queue
            ' the next accept shuts the listener down.
            server.BeginAcceptTcpClient(New AsyncCallback(AddressOf AcceptTcpClient), Nothing)
        Catch ex As Exception
            Engine.Logger?.Warn($"{ToString()} An exception occured while awating connections", ex)
            Disconnect()
        End Try
    End Sub
    ''' <summary>
    ''' Exceptions from a single client are only logged; the channel stays in clients until it
    ''' raises ConnectionEnded.
    ''' </summary>
    Private Sub RxClient_ConnectionException(ByVal sender As Object, ByVal e As Exception)
        Dim socket As TcpRxClientDataChannel = sender
        Engine.Logger?.Info($"{ToString()} Exception from client {socket.RemoteEndpoint.ToString()}", e)
    End Sub
    ''' <summary>
    ''' Clears every per-client record: a reconnecting client gets a new channel, must LOGIN again
    ''' and starts with an empty partial-line buffer. Sync group subscriptions are not removed here;
    ''' setOneTimeSync drops disconnected channels when it next runs.
    ''' </summary>
    Private Sub RxClient_ConnectionEnded(ByVal sender As Object, ByVal e As EventArgs)
        Dim socket As TcpRxClientDataChannel = sender
        Engine.Logger?.Info($"{ToString()} Connection ended {socket.RemoteEndpoint.ToString()}")
        SyncLock clients
            clients.Remove(socket)
        End SyncLock
        whologgedin.TryRemove(socket, Nothing)
        pending.TryRemove(socket, Nothing)
    End Sub
    Private Sub RxClient_DataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        If LoggingEnabled Then Engine.Logger?.Debug($"{ToString()} RX:{e.Source} {Encoding.UTF8.GetString(e.Data, 0, e.Length)}")

        Dim client As TcpRxClientDataChannel = sender
        ' Each read is decoded on its own and then joined to whatever text was left over from the
        ' previous read of the same client.
        Dim text As String = Encoding.UTF8.GetString(e.Data, 0, e.Length)
        ' A command split over two reads waits for its line end.
        If pending.ContainsKey(client) Then text = pending(client) & text
        ' Everything after the last CR or LF is kept for the next read. Example: pending "SE" plus
        ' read "T X=1" & vbCrLf & "GET V" gives "SET X=1" & vbCrLf & "GET V"; the last LF is at
        ' index 8, so pending becomes "GET V". With no line end at all, LastIndexOfAny returns -1,
        ' the whole text is kept and nothing is processed yet.
        pending(client) = text.Substring(text.LastIndexOfAny({ControlChars.Cr, ControlChars.Lf}) + 1)
        ' Cuts the kept tail off, leaving only complete lines; in the example above this is "SET
        ' X=1" & vbCrLf, still ending in its line terminator.
        text = text.Substring(0, text.Length - pending(client).Length)
        If text <> "" Then ProcessMessage(text, client)

    End Sub

    ''' <summary>
    ''' Tears down in a fixed order: mark disconnected, stop the listener, close every client, then
    ''' clear login and buffer state. A second call does nothing because of the IsConnected check.
    ''' </summary>
    Public Sub Disconnect() Implements IDataChannelReceive.Disconnect
        If IsConnected = True Then
            IsConnected = False
            server?.Stop()
            SyncLock clients
                ' Looping over a copy keeps the iteration valid even if a client's disconnect
                ' changes the clients list before Clear runs.
                For Each client In clients.ToArray()
                    client.Disconnect()
                Next
                clients.Clear()
            End SyncLock
            ' Logins are tied to channels, so after a restart every client must log in again.
            whologgedin.Clear()
            pending.Clear()
        End If

    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("RaldaLia Control Port:{0}", _port)
    End Function
    Private Function process_del_messages(ByVal str As String) As Boolean
        '  PATTERN DEL <ARRAY NAME> INDEX=<INDEX VAL>
        Dim numFound As Integer = 0
        Dim msgKey As String = ""

        If msgKey.Contains("=") Then
            msgKey = Left(msgKey, msgKey.IndexOf("=")).Trim()
        End If
        If numFound = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
    Private Function process_add_messages(ByVal str As String) As Boolean
        '  PATTERN INSERT <ARRAY NAME> <INDEX VAL> <VALUE VAL> 
        Dim numFound As Integer = 0
        Dim msgKey As String = ""

        If msgKey.Contains("=") Then
            msgKey = Left(msgKey, msgKey.IndexOf("=")).Trim()
        End If
        If numFound = 0 Then
            Return False
        Else

            Return True
        End If

    End Function
    ''' <summary>
    ''' Sends one reply to a single client; the text is encoded as ASCII, so any non-ASCII character
    ''' in a reply is sent as a question mark. Send errors are swallowed, so a failing reply never
    ''' interrupts command processing.
    ''' </summary>
    Public Sub SendMessage(ByVal message As String, ByVal client As TcpRxClientDataChannel)

        If LoggingEnabled Then
            Engine.Logger?.Debug($"{ToString()} TX:{client.IPAddress.ToString() & ":" & client.Port} {message}")
        End If
        Try
            Dim sendBuff() As Byte = Encoding.ASCII.GetBytes(message)
            If client.IsConnected Then client.Send(sendBuff, 0, sendBuff.Length)

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' This is a Shared field, so the SyncLock in ProcessMessage on it puts command processing from
    ''' all clients and all instances one at a time.
    ''' </summary>
    Public Shared wait_aSec As String = ""
    ''' <summary>
    ''' Splits a block of complete lines into commands and dispatches each one by its first word;
    ''' every reply goes back only to the client that sent the command.
    ''' </summary>
    Public Sub ProcessMessage(str As String, client As TcpRxClientDataChannel)
        Try
            ' A bare line end or a missing client produces no reply at all.
            If str = vbCrLf Or client Is Nothing Then
                Return
            End If
            SyncLock wait_aSec
                ' Splitting on CR alone leaves the LF of a CRLF at the start of the next piece and
                ' an empty last piece; the LF is dropped by the token split below, and handlers
                ' that split the raw line on spaces strip it themselves.
                Dim messages() As String = str.Split(vbCr)
                For i = 0 To (messages.Length - 1)

                    ' Tokens are separated by spaces, and any LF is treated as a separator too;
                    ' RemoveEmptyEntries makes repeated spaces harmless and turns blank lines into
                    ' an empty array.
                    Dim splitString = messages(i).Split(New Char() {ControlChars.Lf, " "c}, StringSplitOptions.RemoveEmptyEntries)
                    If splitString.Length = 0 Then
                        Continue For
                    End If

                    If splitString(0) = "" Then
                        Continue For
                    End If

                    ' Command words are matched case-sensitively and in upper case. SET, ADD, DEL,
                    ' SUB and UNSUB need an earlier successful LOGIN on the same channel; GET is
                    ' dispatched without that check. Each handler gets the whole original line,
                    ' not the tokens.
                    If splitString(0) = "LOGIN" Then
                        ' LOGIN <user> <password>: a user of the service's database, with its stored password.
                        If splitString.Count > 2 AndAlso Helpers.IsStoredUserPassword(dmorph.db, splitString(1), splitString(2)) Then
                            ' Only a successful LOGIN adds the entry; a later failed LOGIN sends
                            ' an error but leaves an earlier login in place.
                            whologgedin(client) = True
                            SendMessage("USER LOGGED IN" & vbCrLf, client)
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, client)
                        End If
                    ElseIf splitString(0) = "SET" Then
                        ' Handle the Set Messages now
                        ' SET Variable1=3,Hello=5,Hey=HOW
                        If Not whologgedin.ContainsKey(client) Then
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, client)
                        ElseIf process_set_messages(messages(i)) = False Then
                            SendMessage("ERROR IN COMMAND5" & vbCrLf, client)
                        End If
                    ElseIf splitString(0) = "ADD" Then
                        ' Handle the ADD Messages now
                        If whologgedin.ContainsKey(client) Then
                            If process_add_messages(messages(i)) = False Then
                                SendMessage("ERROR IN COMMAND4" & vbCrLf, client)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, client)
                        End If
                    ElseIf splitString(0) = "DEL" Then
                        'Handle the Reset message
                        If whologgedin.ContainsKey(client) Then
                            If process_del_messages(messages(i)) = False Then
                                SendMessage("ERROR IN COMMAND3" & vbCrLf, client)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, client)
                        End If
                    ElseIf splitString(0) = "GET" Then
                        ' Handle the Get Messages now
                        If process_get_messages(messages(i), client) = False Then
                            SendMessage("ERROR IN COMMAND2" & vbCrLf, client)
                        End If
                    ElseIf splitString(0) = "SUB" Then
                        ' Handle the Subscribe Message
                        If whologgedin.ContainsKey(client) Then
                            If process_sub_messages(messages(i), client) = False Then
                                SendMessage("ERROR IN COMMAND1" & vbCrLf, client)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, client)
                        End If
                    ElseIf splitString(0) = "UNSUB" Then
                        ' Handle the UnSubscribe Message
                        If whologgedin.ContainsKey(client) Then
                            If process_unsub_messages(messages(i), client) = False Then
                                SendMessage("ERROR IN COMMAND6" & vbCrLf, client)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, client)
                        End If
                    Else
                        ' The reply echoes the whole received block, not only the line that
                        ' failed.
                        SendMessage("ERROR IN COMMAND - Message Contains No Valid Controls " & str & vbCrLf, client)
                    End If

                Next
            End SyncLock
        Catch ex As Exception
            ' Any exception from a handler, such as a failed Enum.Parse or CBool, ends processing
            ' of the remaining lines in this block and is reported back to the client as text.
            SendMessage("Control Protocol Error: " & ex.Message & vbCrLf, client)
        End Try
    End Sub
    ''' <summary>
    ''' Routes SET lines: the three dotted prefixes go to their own handlers, and anything else is
    ''' read as a comma-separated list of KEY=VALUE settings for the redundant server.
    ''' </summary>
    Private Function process_set_messages(ByVal str As String) As Boolean

        Dim SetFound As Boolean = False
        ' The prefix tests use Contains, so the leading LF left by the CR split does not stop a
        ' match.
        If str.Contains("SET PATHFINDERCORECLIENT.") Then
            If process_pfcore_set_commands(str) Then
                Return True
            Else
                Return False
            End If
        ElseIf str.Contains("SET SYNCGROUP.") Then
            If process_syncgroup_set_commands(str) Then
                Return True
            Else
                Return False
            End If
        ElseIf str.Contains("SET ONETIMESYNC.") Then
            If process_onetimesync_set_commands(str) Then
                Return True
            Else
                Return False
            End If
        Else
            ' Example: "SET SERVERSTATUS=-1,SERVERCONTROLMODE=X" becomes the two items
            ' "SERVERSTATUS=-1" and "SERVERCONTROLMODE=X"; Trim also removes the leading LF.
            Dim messageArray() As String = Split(str.Replace("SET ", "").Trim(), ",")
            Dim messages(messageArray.Count) As String
            For i = 0 To messageArray.Count - 1
                Dim msgKey As String = ""

                ' The key is the text before the first "=", trimmed; an item without "=" is used
                ' whole as the key, and unknown keys are ignored.
                If messageArray(i).Contains("=") Then
                    msgKey = Left(messageArray(i), messageArray(i).IndexOf("=")).Trim()
                Else
                    msgKey = messageArray(i)
                End If
                Select Case msgKey
                    Case "SERVERSTATUS"
                        ' GetSetState extracts the value for this key, and CInt turns it into a
                        ' status number.
                        Dim sstate As Integer = CInt(Helpers.GetSetState(messageArray(i), "SERVERSTATUS"))

                        ' -1 flips the server between standby and main; any other number is cast
                        ' straight to the status enum.
                        If sstate = -1 Then
                            If dmorph.redundantServer.Status = MivoTec.ServerStatus.standby Then
                                dmorph.redundantServer.Status = MivoTec.ServerStatus.main
                            Else
                                dmorph.redundantServer.Status = MivoTec.ServerStatus.standby
                            End If

                        Else
                            dmorph.redundantServer.Status = CType(sstate, MivoTec.ServerStatus)
                        End If

                        SetFound = True

                    Case "SERVERCONTROLMODE"
                        ' The value is lower-cased before Enum.Parse, so it must match a
                        ' ControlMode member name written in lower case; an unknown name throws
                        ' and the client receives a "Control Protocol Error" reply.
                        dmorph.redundantServer.ControlMode = CType(System.Enum.Parse(GetType(MivoTec.ControlMode), Helpers.GetSetState(messageArray(i), "SERVERCONTROLMODE").ToLower), MivoTec.ControlMode)
                        SetFound = True


                End Select

            Next
            If SetFound = True Then
                Dim json As New Newtonsoft.Json.Linq.JArray

                json.Add(New Newtonsoft.Json.Linq.JObject(
New Newtonsoft.Json.Linq.JProperty("refreshsettings", "{""status"":""refreshsettings""}")))
                ' Web clients are told to reload settings only when at least one key was applied;
                ' otherwise the SET is reported as an error.
                dmorph.UpdateWebsocket("refreshsettings", "{""status"":""refreshsettings""}")

                Return True
            Else
                Return False
            End If

        End If


    End Function
    ''' <summary>
    ''' Example: "SET PATHFINDERCORECLIENT.12 ENABLED=TRUE,PRIORITY=2" sets fields on the data
    ''' channel whose Id matches 12. Pairs are applied in order as they are read.
    ''' </summary>
    Private Function process_pfcore_set_commands(ByVal str As String) As Boolean

        Dim settingFound As Boolean = False

        ' After the prefix is removed the text is "<id> <pairs>"; without a space there is no pair
        ' list and the command fails.
        Dim getMessage As String = str.Replace("SET PATHFINDERCORECLIENT.", "").Trim()
        Dim spaceIndex = getMessage.IndexOf(" ")
        If spaceIndex = -1 Then
            Return False
        End If
        Dim id = getMessage.Substring(0, spaceIndex)
        Dim namevaluepairs = getMessage.Substring(spaceIndex + 1).Split(",")
        For Each pairs In namevaluepairs
            Dim vals = pairs.Split("=")
            ' A pair must split into exactly one name and one value; anything else is skipped
            ' silently.
            If vals.Count = 2 Then
                Dim name = vals(0).Trim()
                Dim value = vals(1).Trim()
                Select Case name.ToUpper()
                    Case "ENABLED"
                        ' When no channel has this id the pair is skipped and does not count as
                        ' found.
                        Dim pfClient = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = id)
                        If pfClient IsNot Nothing Then
                            TryCast(pfClient, PathfinderCoreDataChannel).Enabled = CBool(value)
                            settingFound = True
                        End If
                    Case "LOGGING"
                        Dim pfClient = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = id)
                        If pfClient IsNot Nothing Then
                            TryCast(pfClient, PathfinderCoreDataChannel).Logging = CBool(value)
                            settingFound = True
                        End If
                    Case "PRIORITY"
                        ' Priority must be unique among all receivers of type "pfCoreClient".
                        Dim pfClient = dmorph.luaEngine.GetReceivers().FindAll(Function(x) x.Type = "pfCoreClient")
                        If pfClient IsNot Nothing Then
                            ' Looks for another channel, not the target itself, that already holds
                            ' the requested priority level.
                            Dim checkForIDMatch = pfClient.Find(Function(x) TryCast(x, PathfinderCoreDataChannel).PriorityLevel = CInt(value) And Not (TryCast(x, PathfinderCoreDataChannel).Id = CInt(id)))
                            If checkForIDMatch IsNot Nothing Then
                                ' A clash aborts the whole command at once, but pairs handled
                                ' earlier in the same line stay applied and no refresh is sent to
                                ' web clients.
                                Return False
                            End If

                            Dim client As IDataChannelReceive = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = id)
                            If client IsNot Nothing Then
                                TryCast(client, PathfinderCoreDataChannel).PriorityLevel = value
                                settingFound = True
                            End If
                        Else
                            Return False
                        End If
                End Select
            End If
        Next

        ' Any applied pair makes web clients reload their settings; the same refreshsettings JSON
        ' is sent as in process_set_messages.
        If settingFound Then
            dmorph.UpdateWebsocket("refreshsettings", "{" + Chr(34) + "status" + Chr(34) + ":" + Chr(34) + "refreshsettings" + Chr(34) + "}")
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Answers one line for a single channel. Example: "GET PATHFINDERCORECLIENT.12
    ''' ENABLED,FOO,LOGGING" replies "STATUS PATHFINDERCORECLIENT.12 ENABLED=TRUE,LOGGING=FALSE";
    ''' unknown names are left out.
    ''' </summary>
    Private Function process_pfcore_get_commands(ByVal str As String, ByVal client As TcpRxClientDataChannel) As Boolean

        ' GET PATHFINDERCORECLIENT.id ENABLED,LOGGING
        ' STATUS PATHFINDERCORECLIENT.id ENABLED=TRUE,LOGGING=FALSE

        Dim settingsFound As Boolean = False
        Dim getMessage As String = str.Replace("GET PATHFINDERCORECLIENT.", "").Trim()
        Dim spaceIndex = getMessage.IndexOf(" ")
        If spaceIndex = -1 Then
            Return False
        End If
        Dim id = getMessage.Substring(0, spaceIndex)
        Dim namevaluepairs = getMessage.Substring(spaceIndex + 1).Split(",")
        ' The array holds one slot per requested name plus one spare, so slot idx always lines up
        ' with the name at position idx.
        Dim settingOutput(namevaluepairs.Count) As String
        Dim idx = 0
        For Each name As String In namevaluepairs
            Select Case name.ToUpper().Trim()
                Case "ENABLED"
                    Dim pfClient = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = id)
                    If pfClient IsNot Nothing Then
                        settingOutput(idx) = "ENABLED=" & If(TryCast(pfClient, PathfinderCoreDataChannel).Enabled = True, "TRUE", "FALSE")
                        settingsFound = True
                    End If
                Case "LOGGING"
                    Dim pfClient = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = id)
                    If pfClient IsNot Nothing Then
                        settingOutput(idx) = "LOGGING=" & If(TryCast(pfClient, PathfinderCoreDataChannel).Logging = True, "TRUE", "FALSE")
                        settingsFound = True
                    End If
                Case "PRIORITY"
                    Dim pfClient = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = id)
                    If pfClient IsNot Nothing Then
                        settingOutput(idx) = "PRIORITY=" & TryCast(pfClient, PathfinderCoreDataChannel).PriorityLevel
                        settingsFound = True
                    End If
                Case "LOGINSTATUS"
                    Dim pfClient = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = id)
                    If pfClient IsNot Nothing Then
                        settingOutput(idx) = "LOGINSTATUS=" + [Enum].GetName(GetType(PathfinderLoginStatus), TryCast(pfClient, PathfinderCoreDataChannel).LoginStatus).ToUpper()
                        settingsFound = True
                    End If
                Case "CONNECTIONSTATUS"
                    Dim pfClient = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = id)
                    If pfClient IsNot Nothing Then
                        settingOutput(idx) = "CONNECTIONSTATUS=" & [Enum].Parse(GetType(ConnectionStatus), TryCast(pfClient, PathfinderCoreDataChannel).State).ToString().ToUpper()
                        settingsFound = True
                    End If
            End Select
            idx += 1
        Next
        Dim sendBackString As String = ""
        If namevaluepairs.Count > 0 Then

            For idx = 0 To namevaluepairs.Count - 1
                ' Unfilled slots are Nothing, which VB compares equal to "", so unknown names and
                ' missing channels are skipped.
                If settingOutput(idx) = "" Then
                    Continue For
                End If
                If sendBackString = "" Then
                    sendBackString = settingOutput(idx).ToUpper()
                Else
                    sendBackString = sendBackString & "," & settingOutput(idx).ToUpper()
                End If
            Next
        End If
        If sendBackString <> "" Then
            ' Nothing is sent when no name produced a value; the caller then sends ERROR IN
            ' COMMAND2 because settingsFound is False.
            SendMessage("STATUS PATHFINDERCORECLIENT." + id + " " + sendBackString + vbCrLf, client)
        End If

        If settingsFound Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same request shape as the channel GET but keyed by sync group name, collected into a list
    ''' instead of a fixed array. Group names are matched case-sensitively.
    ''' </summary>
    Private Function process_syncgroup_get_commands(ByVal str As String, ByVal client As TcpRxClientDataChannel) As Boolean

        ' STATUS SYNCGROUP.SYNCGROUPNAME ENABLED=TRUE,SYNCON=FALSE, INSYNC=FALSE, INSYNCMEMBERS=20,21,22

        Dim settingsFound As Boolean = False
        Dim getMessage As String = str.Replace("GET SYNCGROUP.", "").Trim()
        Dim spaceIndex = getMessage.IndexOf(" ")
        If spaceIndex = -1 Then
            Return False
        End If
        Dim syncgroupname = getMessage.Substring(0, spaceIndex)
        Dim namevaluepairs = getMessage.Substring(spaceIndex + 1).Split(",")

        Dim sendString As New List(Of String)
        For Each name As String In namevaluepairs
            Dim settingOutput As String = ""
            Select Case name.ToUpper().Trim()
                Case "ENABLED"
                    Dim sync = dmorph.PFCoreSyncGroups.Find(Function(x) x.Name = syncgroupname)
                    If sync IsNot Nothing Then
                        settingOutput = "ENABLED=" & If(sync.Enabled = True, "TRUE", "FALSE")
                    End If
                Case "SYNCON"
                    Dim sync = dmorph.PFCoreSyncGroups.Find(Function(x) x.Name = syncgroupname)
                    If sync IsNot Nothing Then
                        settingOutput = "SYNCON=" & If(sync.Syncing = True, "TRUE", "FALSE")
                    End If

                Case "INSYNC"
                    Dim sync = dmorph.PFCoreSyncGroups.Find(Function(x) x.Name = syncgroupname)
                    If sync IsNot Nothing Then
                        settingOutput = "INSYNC=" & If(sync.InSync = True, "TRUE", "FALSE")
                    End If

                Case "INSYNCMEMBERS"
                    Dim sync = dmorph.PFCoreSyncGroups.Find(Function(x) x.Name = syncgroupname)
                    ' Unlike the other names, a missing group here aborts the whole GET at once
                    ' without sending values already gathered for earlier names.
                    If sync Is Nothing Then
                        Return False
                    End If
                    Dim clientIds = dmorph.luaEngine.GetDataChannels.ToList().FindAll(Function(x) x.Type = "pfCoreClient")
                    Dim onlineInSyncMembers As String = "NONE"
                    ' A member counts as online only if its channel exists, is connected, is
                    ' enabled and has logged in successfully. Example: members 20, 21, 22 with
                    ' only 20 and 22 qualifying gives "INSYNCMEMBERS=20,22"; none gives
                    ' "INSYNCMEMBERS=NONE".
                    For y = 0 To sync.PathfinderCoreClients.Count - 1

                        Dim pfclient = clientIds.Find(Function(z) z.Id = sync.PathfinderCoreClients(y))
                        If pfclient IsNot Nothing Then
                            If pfclient.IsConnected And TryCast(pfclient, PathfinderCoreDataChannel).Enabled = True And TryCast(pfclient, PathfinderCoreDataChannel).LoginStatus = PathfinderLoginStatus.successful Then
                                If onlineInSyncMembers = "NONE" Then
                                    onlineInSyncMembers = pfclient.Id
                                Else
                                    onlineInSyncMembers = onlineInSyncMembers & "," & pfclient.Id
                                End If
                            End If
                        End If
                    Next
                    settingOutput = "INSYNCMEMBERS=" + onlineInSyncMembers
            End Select
            If Not String.IsNullOrEmpty(settingOutput) Then
                sendString.Add(settingOutput.ToUpper())
                settingsFound = True
            End If

        Next
        ' The pieces are joined with commas in request order; the member list also uses commas, so
        ' it continues the same comma-separated reply.
        Dim stringToSend = String.Join(",", sendString)
        If Not String.IsNullOrEmpty(stringToSend) Then
            SendMessage("STATUS SYNCGROUP." + syncgroupname + " " + stringToSend + vbCrLf, client)
        End If

        Return settingsFound

    End Function
    ''' <summary>
    ''' Accepts exactly one NAME=VALUE after the group name, for example "SET SYNCGROUP.G1
    ''' ENABLED=TRUE"; a second "=" makes the split length wrong and the command fails.
    ''' </summary>
    Private Function process_syncgroup_set_commands(ByVal str As String) As Boolean

        Dim setFound As Boolean = False
        Dim getMessage As String = str.Replace("SET SYNCGROUP.", "").Trim()
        Dim spaceIndex = getMessage.IndexOf(" ")
        If spaceIndex = -1 Then
            Return False
        End If
        Dim syncgroupname = getMessage.Substring(0, spaceIndex)
        Dim namevaluepair = getMessage.Substring(spaceIndex + 1).Split("=")
        If namevaluepair.Length <> 2 Then
            Return False
        End If
        Dim name = namevaluepair(0).ToUpper().Trim()
        Dim value = namevaluepair(1).Trim()

        Dim sync = dmorph.PFCoreSyncGroups.Find(Function(x) x.Name = syncgroupname)
        If sync IsNot Nothing Then
            Select Case name
                Case "ENABLED"
                    ' Only "TRUE" in any letter case enables the group; every other value disables
                    ' it and still counts as a successful SET.
                    Dim enableVal As Boolean = (value.ToUpper() = "TRUE")

                    sync.Enabled = enableVal
                    ' Enabling resends subscriptions to every member channel of the group;
                    ' disabling sends nothing to the members.
                    If enableVal = True Then
                        For i = 0 To sync.PathfinderCoreClients.Count - 1
                            dmorph.SendPFCoreSubscriptions(sync, sync.PathfinderCoreClients(i))
                        Next
                    End If
                    setFound = True
            End Select
        End If

        Return setFound

    End Function

    ''' <summary>
    ''' Parses "SET ONETIMESYNC.&lt;group&gt; MASTER=&lt;id&gt; SLAVE=&lt;id&gt;,&lt;id&gt;" and
    ''' passes the pieces to setOneTimeSync. The separators include their leading space and are
    ''' case-sensitive.
    ''' </summary>
    Private Function process_onetimesync_set_commands(ByVal str As String) As Boolean

        Dim setFound As Boolean = False
        Dim getMessage As String = str.Replace("SET ONETIMESYNC.", "").Trim()
        ' Example: "G1 MASTER=202 SLAVE=201,203" splits into "G1" and "202 SLAVE=201,203".
        Dim parts = getMessage.Split(New String() {" MASTER="}, StringSplitOptions.None)
        If parts.Length <> 2 Then
            Return False
        End If

        Dim syncgroupname = parts(0).Trim()

        Dim masterandSlave = parts(1).Split(New String() {" SLAVE="}, StringSplitOptions.None)
        If masterandSlave.Length < 1 OrElse masterandSlave.Length > 2 Then
            Return False
        End If
        Dim master = masterandSlave(0).Trim()
        Dim slaves = String.Empty
        ' Without a SLAVE part the slave list is empty, and setOneTimeSync then returns False
        ' because no slave id survives.
        If masterandSlave.Length = 2 Then
            slaves = masterandSlave(1).Trim()
        End If

        Dim sync = dmorph.PFCoreSyncGroups.Find(Function(x) x.Name = syncgroupname)
        If sync IsNot Nothing Then
            Return setOneTimeSync(master, slaves, sync)
        End If

        ' Reached only when no group has this name, so the result is False.
        Return setFound

    End Function

    ' SET ONETIMESYNC.SYNCNAME MASTER=202 SLAVE=201,202, 203 
    Public Function setOneTimeSync(master As String, slave As String, group As PathfinderSyncGroup) As Boolean
        ' Copies the master's current value of every property in the group to each chosen slave
        ' channel, and brackets the copy with BEGINSYNC and ENDSYNC notices to the group's
        ' subscribers.
        Dim masterid As Integer
        If Integer.TryParse(master, masterid) Then
            Dim masterFound As Boolean = dmorph.luaEngine.GetDataChannels().Any(Function(x) x.Id = masterid And x.Type = "pfCoreClient")
            Dim pflist As New List(Of Integer)
            If masterFound = True Then
                ' Slave ids that do not parse, equal the master, or do not belong to a
                ' "pfCoreClient" channel are dropped without an error; only the ones left are
                ' synced.
                For Each sid In slave.Split(",")
                    Dim slaveid As Integer
                    If Integer.TryParse(sid.Trim(), slaveid) AndAlso slaveid <> masterid Then
                        If dmorph.luaEngine.GetDataChannels().Any(Function(x) x.Id = slaveid And x.Type = "pfCoreClient") Then
                            If slaveid <> masterid Then
                                pflist.Add(slaveid)
                            End If
                        End If
                    End If
                Next
            Else
                Return False
            End If

            'if each slave is valid pf id 
            'iterate through list of slaveids and set 
            If pflist.Any Then
                ' The loop runs over a copy, so removing subscribers whose channel is no longer
                ' connected does not disturb it; live ones are told the sync is starting.
                group.SubscribedConnections.ToList().ForEach(Sub(channel)
                                                                 If channel.IsConnected Then
                                                                     channel.Send("STATUS ONETIMESYNC." + group.Name + " BEGINSYNC" + vbCrLf)
                                                                 Else
                                                                     group.SubscribedConnections.Remove(channel)
                                                                 End If
                                                             End Sub)
                Try
                    For Each prop In group.Properties
                        For Each kvp In prop.PfCoreInstanceValues
                            ' The lookup by master id throws if the master has no value for this
                            ' property; the Catch then logs, ENDSYNC is never sent and the method
                            ' returns False.
                            Dim mastervalue As String = prop.PfCoreInstanceValues(masterid).PropertyValue
                            If kvp.Key <> masterid Then
                                If pflist.Contains(kvp.Key) Then
                                    Dim pfclient = dmorph.luaEngine.GetDataChannels().Find(Function(x) x.Id = kvp.Key)
                                    ' Slaves that are not currently connected are skipped, so they
                                    ' keep their old value without any error being reported.
                                    If pfclient IsNot Nothing And pfclient.IsConnected = True Then
                                        TryCast(pfclient, PathfinderCoreDataChannel).SendSet(prop.PropertyPath + " " + prop.PropertyValues + "=" + Helpers.CheckForQuotes(mastervalue))
                                    End If
                                End If
                            End If
                        Next
                    Next
                    ' Subscribers receive ENDSYNC only after every property has been sent, and the
                    ' method reports success.
                    group.SubscribedConnections.ToList().ForEach(Sub(channel) channel.Send("STATUS ONETIMESYNC." + group.Name + " ENDSYNC" + vbCrLf))
                    Return True
                Catch ex As Exception
                    Engine.Logger?.Warn($"{ToString()} One time sync of {group.Name} failed", ex)
                End Try
                Return False

            Else

                Return False


            End If


        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Routes GET lines: the two dotted prefixes go to their own handlers, and everything else is a
    ''' comma-separated list of server keys answered in a single STATUS line.
    ''' </summary>
    Private Function process_get_messages(ByVal str As String, ByVal client As TcpRxClientDataChannel) As Boolean

        Dim GetFound As Boolean = False

        If str.Contains("GET PATHFINDERCORECLIENT.") Then
            If process_pfcore_get_commands(str, client) Then
                Return True
            Else
                Return False
            End If
        End If

        If str.Contains("GET SYNCGROUP.") Then
            If process_syncgroup_get_commands(str, client) Then
                Return True
            Else
                Return False
            End If
        End If


        ' Example: "GET SERVERSTATUS,VERSION" replies "STATUS
        ' SERVERSTATUS=<number>,VERSION=<assembly version>"; unknown keys are omitted, and if none
        ' is known nothing is sent and the caller replies ERROR IN COMMAND2.
        Dim messageArray() As String = Split(str.Replace("GET ", "").Trim(), ",")
        Dim messages(messageArray.Count) As String
        For i = 0 To messageArray.Count - 1
            Dim msgKey As String = messageArray(i).Trim()

            Select Case msgKey

                Case "SERVERSTATUS"
                    ' The & operator turns the status enum into its numeric value, the same number
                    ' form SET SERVERSTATUS accepts; the other keys below reply with upper-cased
                    ' enum names instead.
                    messages(i) = "SERVERSTATUS=" & dmorph.redundantServer.Status
                    GetFound = True

                Case "VERSION"
                    messages(i) = "VERSION=" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
                    GetFound = True

                Case "SERVERCONTROLMODE"
                    messages(i) = "SERVERCONTROLMODE=" & [Enum].GetName(GetType(MivoTec.ControlMode), dmorph.redundantServer.ControlMode).ToUpper()
                    GetFound = True

                Case "ALTSERVERCONNECTIONSTATUS"
                    messages(i) = "ALTSERVERCONNECTIONSTATUS=" & [Enum].GetName(GetType(ConnectionStatus), dmorph.redundantServer.AltServerConnectionStatus).ToUpper()
                    GetFound = True

            End Select

        Next
        Dim sendBackString As String = ""
        If messageArray.Count > 0 Then

            For i = 0 To messageArray.Count - 1
                If messages(i) = "" Then
                    Continue For
                End If
                If sendBackString = "" Then
                    sendBackString = messages(i).ToUpper()
                Else
                    sendBackString = sendBackString & "," & messages(i).ToUpper()
                End If
            Next
        End If
        If sendBackString <> "" Then
            SendMessage("STATUS " + sendBackString + vbCrLf, client)
        End If
        If GetFound = True Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Handles "SUB SYNCGROUP.&lt;name&gt;": adds this client to the group's subscribers, which
    ''' later receive the ONETIMESYNC BEGINSYNC and ENDSYNC notices. Only the SYNCGROUP category is
    ''' recognised.
    ''' </summary>
    Private Function process_sub_messages(ByVal str As String, ByVal client As TcpRxClientDataChannel) As Boolean
        Dim SubFound As Boolean = False
        Dim msgArray() As String = str.Split(" ")

        Dim dev As String
        If msgArray.Length > 1 Then
            ' The first word can start with the LF left over from the CR split in ProcessMessage;
            ' stripping it lets the "SUB" comparison match.
            dev = msgArray(0).ToUpper.Replace(vbLf, "").Replace(vbCr, "").Replace(vbCrLf, "")
            ' Only the text between the first and second dots is used as the group name, and it is
            ' matched case-sensitively.
            msgArray = msgArray(1).Split(".")

            If msgArray.Length > 1 Then
                If dev = "SUB" Then
                    Dim category As String = msgArray(0).ToUpper()
                    Dim id As String = msgArray(1)
                    If category = "SYNCGROUP" Then
                        'Lets try to match the id with a device
                        Dim group = dmorph.PFCoreSyncGroups.Find(Function(x) x.Name = id)
                        If group IsNot Nothing Then
                            ' Subscribing twice keeps a single entry, and the client is still told
                            ' SUBSCRIBED again.
                            If Not group.SubscribedConnections.Contains(client) Then group.SubscribedConnections.Add(client)

                            SubFound = True
                            SendMessage("STATUS SYNCGROUP." + id + " SUBSCRIBED" + vbCrLf, client)
                        End If
                    End If
                End If


            End If

        End If

        Return SubFound
    End Function
    ''' <summary>
    ''' Mirror of process_sub_messages: the same parsing of the category and group name, removing
    ''' the subscription instead of adding it.
    ''' </summary>
    Private Function process_unsub_messages(ByVal str As String, ByVal client As TcpRxClientDataChannel) As Boolean
        Dim UnSubFound As Boolean = False
        Dim msgArray() As String = str.Split(" ")
        Dim dev As String

        If msgArray.Length > 1 Then
            dev = msgArray(0).ToUpper.Replace(vbLf, "").Replace(vbCr, "").Replace(vbCrLf, "")
            msgArray = msgArray(1).Split(".")
            If msgArray.Length > 1 Then
                If dev = "UNSUB" Then
                    Dim category As String = msgArray(0).ToUpper()
                    Dim id As String = msgArray(1)
                    If category = "SYNCGROUP" Then
                        'Lets try to match the id with a device
                        Dim group = dmorph.PFCoreSyncGroups.Find(Function(x) x.Name = id)
                        If group IsNot Nothing Then
                            ' A client that was not subscribed still gets UNSUBSCRIBED, and the
                            ' command counts as found as long as the group exists.
                            If group.SubscribedConnections.Contains(client) Then group.SubscribedConnections.Remove(client)

                            UnSubFound = True
                            SendMessage("STATUS SYNCGROUP." + id + " UNSUBSCRIBED" + vbCrLf, client)
                        End If
                    End If
                End If

            End If
        End If

        Return UnSubFound
    End Function
End Class
