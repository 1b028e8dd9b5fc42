Imports WebSocketSharp.Server

''' <summary>
''' Handles a WebSocket connection: it announces new connections through a shared event and lets
''' each client switch its own flags with JSON commands. Incoming text goes from OnMessage to
''' HandleWebSocketReceive, which parses text starting with "{" and switches on the "control" value.
''' The flags and sync-group list are instance fields, so subscription state belongs to one behavior
''' instance, while ClientConnected is shared.
''' </summary>
Public Class raldaliasocket
  Inherits WebSocketBehavior
  Public Delegate Sub ClientConnectedEventHandler(ByVal senderId As String)

  ''' <summary>
  ''' Because the event is Shared, handlers hear about every connection's open, identified by its
  ''' session ID.
  ''' </summary>
  Public Shared Event ClientConnected As ClientConnectedEventHandler
  Protected Overrides Sub OnOpen()
    RaiseEvent ClientConnected(MyBase.ID)
  End Sub
  Protected Overrides Sub OnMessage(ByVal e As WebSocketSharp.MessageEventArgs)
    HandleWebSocketReceive(e.Data)
  End Sub
  Public Sub HandleWebSocketReceive(ByVal command As String)
    Try
      ' Text that is not JSON is ignored, and a parse failure or a missing "control" key lands in
      ' the catch before any state changes.
      If command.Trim().StartsWith("{") Then

        Dim json As Newtonsoft.Json.Linq.JObject
        json = Newtonsoft.Json.Linq.JObject.Parse(command)
        Dim jt As Newtonsoft.Json.Linq.JToken = Nothing
        Dim syncGroup = ""
        If json.TryGetValue("delayunit", jt) Then
          json.GetValue("delayunit").ToString()
        End If
        Dim operation As String = (json.GetValue("control").ToString())
        Select Case operation
          Case "subscribeslotupdates"
            If json.TryGetValue("syncgroup", jt) Then
              syncGroup = (json.GetValue("syncgroup").ToString())
              ' Repeated subscribes append, so duplicates can pile up; unsubscribing clears every
              ' group at once.
              subscribedSyncGroups.Add(syncGroup)
              Me.sendPfSyncGroupUpdates = True
            End If

          Case "unsubscribeslotupdates"
            subscribedSyncGroups.Clear()
            Me.sendPfSyncGroupUpdates = False
          Case "axiamsgon"
            SendAxiaMessage = True
          Case "axiamsgoff"
            SendAxiaMessage = False
          Case "debugmsgon"
            SendDebugMessage = True
            ' The confirmation goes only to this client's session.
            MyBase.Send("Websocket Debug ON")
          Case "metermsgon"
          Case "metermsgoff"
          Case "fastmetermsgon"
          Case "slowmetermsgon"
        End Select
      End If

    Catch ex As Exception

    End Try


  End Sub
  Protected Overrides Sub OnClose(ByVal e As WebSocketSharp.CloseEventArgs)
  End Sub
  Protected Overrides Sub OnError(ByVal e As WebSocketSharp.ErrorEventArgs)
  End Sub
  Public SendAxiaMessage As Boolean = False
  Public SendDebugMessage As Boolean = False

  Public sendPfSyncGroupUpdates As Boolean = False
  Public subscribedSyncGroups As New List(Of String)
End Class
