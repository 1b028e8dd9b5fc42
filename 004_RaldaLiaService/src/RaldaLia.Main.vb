Imports System.Xml
Imports log4net
Imports LuaEngine
Imports Newtonsoft.Json.Linq
Imports RulesEngine.Models

Partial Public Class RaldaLia

    Public Shared logger As ILog = LogManager.GetLogger(GetType(RaldaLia))

    'Global settings, written to Settings.xml by SaveSettings
    Public TCPControlPort As Integer
    Public sortingoptions As Integer
    Public startLuaScriptDelay As Integer
    Public keepsLogsForDays As Integer = 30
    Public pfsynctimerinterval As Integer
    ''' <summary>
    ''' Milliseconds a property with Debounce set waits for its value to settle before it is set on
    ''' the other instances of its group.
    ''' </summary>
    Public pfdebounceinterval As Integer
    ''' <summary>
    ''' Logging of the sync groups whose own LoggingLevel is Global.
    ''' </summary>
    Public GlobalLoggingLevel As PathfinderSyncGroup.LoggingLevelEnum = PathfinderSyncGroup.LoggingLevelEnum.Off
    Public WebPort As Integer
    Public useEmberPlus As Boolean
    Public useSSL As Boolean
    Public sslCertPath As String = ""
    Public sslCertPass As String = ""
    Public syslogEnabled As Boolean
    Public syslogServer As String = "127.0.0.1"
    Public syslogPort As Integer = 514

    Public mailsettings As New EmailSettings With {.emailGroups = New List(Of EmailGroup), .Server = New EmailServerSettings}
    Public EPLicence As New Licence
    Public http As Http
    Public ControlProtocol As ControlProtocol
    Public luaEngine As Engine
    Public redundantServer As MivoTec.MivoTecServer
    Public PFCoreSyncGroups As New List(Of PathfinderSyncGroup)
    Public AxiaGpioObj As New AxiaGPIO
    Public wheatstoneblades As New Dictionary(Of WheatstoneBlade, TCPConnection)
    Public rulesEngine As RaldaLiaRulesEngine
    Public workFlows As New List(Of Workflow)
    ''' <summary>
    ''' Ember+ provider. Its library is not part of this build, so this stays Nothing and the
    ''' settings report it as not running.
    ''' </summary>
    Public emberplus As Object = Nothing

    Public ReadOnly Property tlli As JalteVex.EasyIntegration.TLLInterface
        Get
            Return EPLicence?.tlli
        End Get
    End Property

    ''' <summary>
    ''' Number of rules workflows loaded into rulesEngine.
    ''' </summary>
    Public ReadOnly Property GlobalRulesCounter As Integer
        Get
            If rulesEngine Is Nothing Then Return 0
            Return rulesEngine.GetWorkflows.Count
        End Get
    End Property

    Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New RaldaLia())
    End Sub

    Function CreateSetting(name As String, value As String, xml As XmlDocument) As XmlNode
        Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, name, "")
        node.InnerText = value
        Return node
    End Function

    ''' <summary>
    ''' Sends [{"name": "value"}] to every web client.
    ''' </summary>
    Public Sub UpdateWebsocket(name As String, value As String)
        Dim json As New JArray
        json.Add(New JObject(New JProperty(name, value)))
        http?.BroadcastMessage(json.ToString)
    End Sub

    ''' <summary>
    ''' Runs the received text through every loaded workflow. Each rule that succeeds sends its
    ''' SuccessEvent back on the channel the data came from, with {luaResult} filled from the Lua
    ''' function the rule names in its "luaFunction" property.
    ''' </summary>
    Public Sub ProcessAPIReceive(data As Byte(), length As Integer, id As Integer)
        If rulesEngine Is Nothing Then Return
        Dim text As String = System.Text.Encoding.UTF8.GetString(data, 0, length)
        For Each wf In rulesEngine.GetWorkflows
            Try
                Dim results = rulesEngine.ExecuteAllRulesAsync(wf.WorkflowName, New RuleParameter("data", text), New RuleParameter("id", id)).Result
                For Each result In results.Where(Function(x) x.IsSuccess AndAlso Not String.IsNullOrEmpty(x.Rule.SuccessEvent))
                    Dim reply As String = result.Rule.SuccessEvent
                    Dim luaFunction As Object = Nothing
                    If result.Rule.Properties IsNot Nothing AndAlso result.Rule.Properties.TryGetValue("luaFunction", luaFunction) Then
                        luaEngine.ProcessRuleLuaFunction(CStr(luaFunction), data, id, result.ActionResult?.Output, New List(Of String), reply)
                    End If
                    luaEngine.Send(id, reply)
                Next
            Catch ex As Exception
                logger.Error("Rules workflow " & wf.WorkflowName & " - " & ex.Message)
            End Try
        Next
    End Sub

#Region "Pathfinder Core sync groups"

    ''' <summary>
    ''' Adds path/values to the named group unless it is there already, and subscribes each of the
    ''' group's Pathfinder Core clients to it. True when the property was added.
    ''' </summary>
    Public Function AddSyncGroupProperty(syncGroupName As String, path As String, values As String) As Boolean
        Dim group = PFCoreSyncGroups.Find(Function(x) x.Name = syncGroupName)
        If group Is Nothing Then Return False
        SyncLock group
            If group.Properties.Any(Function(x) x.PropertyPath = path AndAlso x.PropertyValues = values) Then Return False
            Dim prop As New PathfinderSyncGroupProperty With {.PropertyPath = path, .PropertyValues = values}
            group.Properties.Add(prop)
            For Each clientId In group.PathfinderCoreClients
                SubscribeSyncProperty(prop, clientId)
            Next
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Sends one Pathfinder Core client the sub and the get of every property in the group.
    ''' </summary>
    Public Sub SendPFCoreSubscriptions(group As PathfinderSyncGroup, clientId As Short)
        SyncLock group
            For Each prop In group.Properties
                SubscribeSyncProperty(prop, clientId)
            Next
        End SyncLock
    End Sub

    Private Sub SubscribeSyncProperty(prop As PathfinderSyncGroupProperty, clientId As Short)
        ' The value is unknown until the get is answered, and that answer is stored as a first read.
        GetSyncInstance(prop, clientId).ResetPropertyValue()
        Dim pfclient = TryCast(luaEngine.GetDataChannels.Find(Function(x) x.Id = clientId), PathfinderCoreDataChannel)
        If pfclient Is Nothing Then Return
        pfclient.SendSub(prop.PropertyPath & " " & prop.PropertyValues)
        pfclient.SendGet(prop.PropertyPath & " " & prop.PropertyValues)
        prop.subSent = True
    End Sub

    Private Function GetSyncInstance(prop As PathfinderSyncGroupProperty, clientId As Short) As PathfinderSyncGroupPropertyInstance
        Dim instance As PathfinderSyncGroupPropertyInstance = Nothing
        If Not prop.PfCoreInstanceValues.TryGetValue(clientId, instance) Then
            instance = New PathfinderSyncGroupPropertyInstance("") With {.dataReceiver = clientId, .readOnly = prop.readOnlyInstances.Contains(clientId), .Debounce = prop.Debounce}
            instance.ResetPropertyValue()
            prop.AddInstance(clientId, instance)
        End If
        Return instance
    End Function

    ''' <summary>
    ''' An indi update from one Pathfinder Core client: stores the value on that client's instance
    ''' of each matching property and, while the group is syncing, sets it on the group's other
    ''' clients. First reads, $RESYNC replies, read-only instances and the echo of our own set
    ''' ($SETID=DM) are stored only.
    ''' </summary>
    Public Sub HandleSyncGroupUpdate(pfClient As PathfinderCoreDataChannel, args As UpdateSyncGroupEventArgs)
        Dim clientId As Short = CShort(pfClient.Id)
        For Each group In PFCoreSyncGroups.ToList
            If Not group.Enabled OrElse Not group.PathfinderCoreClients.Contains(clientId) Then Continue For
            Dim changed As Boolean = False
            SyncLock group
                For Each prop In group.Properties.Where(Function(x) x.PropertyPath = args.path)
                    Dim pair = args.value.FirstOrDefault(Function(x) x.StartsWith(prop.PropertyValues & "="))
                    If pair Is Nothing Then Continue For
                    Dim value As String = pair.Substring(prop.PropertyValues.Length + 1)
                    Dim instance = GetSyncInstance(prop, clientId)
                    Dim firstRead As Boolean = args.txid_readonly OrElse instance.PropertyValue = "<#UNDEFINED#>"
                    instance.CheckFirstSet(value, firstRead)
                    changed = True
                    Dim level = If(group.LoggingLevel = PathfinderSyncGroup.LoggingLevelEnum.Global, GlobalLoggingLevel, group.LoggingLevel)
                    If level >= PathfinderSyncGroup.LoggingLevelEnum.Info Then logger.Info("SyncGroup " & group.Name & " - " & pfClient.Name & " " & prop.PropertyPath & " " & prop.PropertyValues & "=" & value)
                    If group.Syncing AndAlso Not firstRead AndAlso Not instance.readOnly AndAlso args.setId <> "DM" Then
                        If prop.Debounce AndAlso pfdebounceinterval > 0 Then
                            Task.Delay(pfdebounceinterval).ContinueWith(Sub(t)
                                                                            If instance.PropertyValue = value Then SendSyncValue(group, prop, clientId, value, level)
                                                                        End Sub)
                        Else
                            SendSyncValue(group, prop, clientId, value, level)
                        End If
                    End If
                    prop.inSync = prop.PfCoreInstanceValues.Values.Select(Function(x) If(prop.caseSensitive, x.PropertyValue, x.PropertyValue.ToLower)).Distinct.Count = 1
                Next
                If changed Then group.InSync = group.Properties.Count > 0 AndAlso group.Properties.All(Function(x) x.inSync)
            End SyncLock
            If changed AndAlso http IsNot Nothing Then
                Dim json As New JArray
                json.Add(New JObject(New JProperty("pfCoreSyncGroups", Http.GetJSONObjectParseErrors(group))))
                http.sendSubPfSyncMessage(group.Name, json.ToString)
            End If
        Next
    End Sub

    Private Sub SendSyncValue(group As PathfinderSyncGroup, prop As PathfinderSyncGroupProperty, fromId As Short, value As String, level As PathfinderSyncGroup.LoggingLevelEnum)
        For Each otherId In group.PathfinderCoreClients.Where(Function(x) x <> fromId)
            Dim other = TryCast(luaEngine.GetDataChannels.Find(Function(x) x.Id = otherId), PathfinderCoreDataChannel)
            If other Is Nothing OrElse Not other.IsConnected Then Continue For
            Dim command As String = prop.PropertyPath & " " & prop.PropertyValues & "=" & Helpers.CheckForQuotes(value)
            If level = PathfinderSyncGroup.LoggingLevelEnum.Verbose Then logger.Info("SyncGroup " & group.Name & " - set " & other.Name & " " & command)
            other.SendSyncSet(command)
        Next
    End Sub

#End Region

End Class
