Imports LuaEngine
Imports LuaEngine.Scripting
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp
Imports WebSocketSharp.Net
Imports WebSocketSharp.Server


''' <summary>
''' WebSocket behaviour that binds a client to one Lua engine data channel and forwards node
''' requests to it, keeping that binding in this instance's fields.
''' </summary>
Public Class pfcoresocket
    Inherits WebSocketBehavior
    Public SubScriptionID As Integer
    Public DataReceiver As PathfinderCoreDataChannel
    Dim RaldaLia As RaldaLia = Nothing
    Public Sub New(ByRef service As RaldaLia)
        RaldaLia = service
    End Sub
    Protected Overrides Sub OnOpen()

    End Sub
    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        Me.HandleWebSocketReceive(e.Data)
    End Sub


    ''' <summary>
    ''' Input not starting with "{" is ignored; keys are checked in the order pfCoreID, TreeNode,
    ''' SubProperty, so the first present wins, and any exception, bad JSON included, is logged and
    ''' swallowed.
    ''' </summary>
    Sub HandleWebSocketReceive(ByVal command As String)
        Try
            If Not command.Trim.StartsWith("{") Then Exit Sub
            Dim jobj As JObject = JObject.Parse(command)

            If jobj.ContainsKey("pfCoreID") Then
                SubScriptionID = jobj("pfCoreID")
                ' With no matching Id, DataReceiver becomes Nothing and later TreeNode and
                ' SubProperty messages do nothing.
                DataReceiver = RaldaLia.luaEngine.GetDataChannels.Find(Function(x) x.Id = SubScriptionID)
                Send(New JObject(New JProperty("MSG", "Subscribed to DataReceiver " & jobj("pfCoreID").ToString)).ToString)
            ElseIf jobj.ContainsKey("TreeNode") Then
                If Not DataReceiver Is Nothing Then
                    ' A node with a space is sent as is, except one ending ".Page#index", which
                    ' gets a trailing dot.
                    If jobj("TreeNode").ToString.Split(" ").Count > 1 Then
                        If jobj("TreeNode").ToString.EndsWith(".Page#index") Then
                            DataReceiver.SendGet(jobj("TreeNode").ToString & ".")
                        Else

                            Me.DataReceiver.SendGet(jobj("TreeNode").ToString)

                        End If

                    Else
                        If jobj("TreeNode").ToString.Contains(".Prop#") Then
                            Me.DataReceiver.SendGet(jobj("TreeNode").ToString)

                        Else
                            ' A single-token non-property node sends two requests, e.g. "X $DONE
                            ' $UNSORTED" then "X $MAX_DEPTH=1 $DONE".
                            Me.DataReceiver.SendGet(jobj("TreeNode").ToString & " $DONE $UNSORTED")
                            Me.DataReceiver.SendGet(jobj("TreeNode").ToString & " $MAX_DEPTH=1 $DONE")
                        End If

                    End If
                End If
            ElseIf jobj.ContainsKey("SubProperty") Then
                If Not DataReceiver Is Nothing Then
                    ' Without a space, temp(1) is out of range and the exception is logged.
                    Dim temp As String() = jobj("SubProperty").ToString.Split(" ")

                    ' Settings are saved only when the add returns True, but the confirmation is
                    ' sent either way.
                    If RaldaLia.AddSyncGroupProperty(CStr(jobj("SyncGroup")), temp(0), temp(1)) Then RaldaLia.SaveSettings()
                    Send(New JObject(New JProperty("MSG", "Subscribed to Property " & temp(0) & " " & temp(1))).ToString)
                End If


            End If
        Catch ex As Exception
            RaldaLia.logger.Error("pfCore websocket " & command & " - " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnClose(e As CloseEventArgs)
    End Sub

    Protected Overrides Sub OnError(e As ErrorEventArgs)
    End Sub
End Class
