' Writes the service's in-memory configuration back to Settings.xml beside the executable, then
' writes each rules-engine workflow to its own JSON file. SaveSettings loads the existing document
' and overwrites or adds single-value entries under /configuration/globalSettings. It rebuilds the
' blade and mail-group lists in place, then removes the receiver, timer, watcher, redundancy and
' sync-group sections and regenerates them from the Lua engine's data channels, PFCoreSyncGroups
' and redundantServer. Elements this method does not touch survive, because the loaded file is
' edited rather than recreated. Nothing reaches disk until xml.Save, so an exception before that
' point leaves the file as it was; the rule files are written afterwards, each inside its own Try.
Imports System.Timers
Imports System.Threading
Imports System.IO
Imports System.Management
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports TCPClientConnection
Imports RaldaLiaPrototypes
Imports System.Xml
Imports LuaEngine
Imports System.Net.Mail
Imports MailKit.Net.Smtp
Imports MimeKit
Imports MailKit
Imports MimeKit.Text
Imports EmberLib.Glow.FieldTypes
Imports EmberLib
Imports log4net
Imports TLL.TelbezaLicensingLibrary
Imports System.Net
Imports NLua
Imports System.Configuration
Imports EngineRedundancy
Imports RulesEngine
Imports RulesEngine.Models
Imports Newtonsoft.Json
Imports TLS.Licensing.TelbezaLicensingLibraryCore

Partial Public Class RaldaLia
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Reads values from fields of this partial class and from its helper objects. Only tlli, http
    ''' and ControlProtocol are checked for Nothing. The others (mailsettings, EPLicence,
    ''' AxiaGpioObj, redundantServer, luaEngine, PFCoreSyncGroups, rulesEngine, wheatstoneblades)
    ''' must already be set when this is called, or a NullReferenceException ends the save before
    ''' anything is written.
    ''' </summary>
    Sub SaveSettings()
        Dim xml As New XmlDocument
        ' Load throws if the file is missing or malformed, and there is no fallback that builds a
        ' fresh document. An existing Settings.xml containing configuration/globalSettings is
        ' therefore a precondition for every step below.
        xml.Load(My.Application.Info.DirectoryPath & "\Settings.xml")
        If Not xml.SelectSingleNode("/configuration/globalSettings/tcpControl") Is Nothing Then
            ' tcpControl is only updated when present; unlike most settings below, a missing entry
            ' is not added. Integer and Boolean fields assigned to InnerText go through Visual
            ' Basic's implicit conversion, e.g. a port of 5000 becomes "5000" and True becomes
            ' "True".
            xml.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText = Me.TCPControlPort
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/sortingMode") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/sortingMode").InnerText = Me.sortingoptions
        Else
            ' This is the pattern used for most settings: overwrite InnerText when the element
            ' exists, otherwise append a new element built by CreateSetting. Older files gain the
            ' entry on their first save. Appending calls AppendChild on the globalSettings node,
            ' so that node must exist.
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sortingMode", Me.sortingoptions, xml))
        End If
        ' When tlli is Nothing, UseVMwareOnly is neither updated nor added, so whatever value the
        ' file already holds is kept unchanged.
        If tlli IsNot Nothing Then
            If Not xml.SelectSingleNode("/configuration/globalSettings/UseVMwareOnly") Is Nothing Then
                xml.SelectSingleNode("/configuration/globalSettings/UseVMwareOnly").InnerText = tlli.HWID.EnableVMwareDistinctMode
            Else
                xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("UseVMwareOnly", Me.tlli.HWID.EnableVMwareDistinctMode, xml))
            End If
        End If

        ' These seven entries are written with no existence check, so each element must already be
        ' in the file. A missing one throws here, before the document is saved, leaving the whole
        ' file unchanged.
        xml.SelectSingleNode("/configuration/globalSettings/mailServer").InnerText = mailsettings.Server.server
        xml.SelectSingleNode("/configuration/globalSettings/mailPort").InnerText = mailsettings.Server.port
        xml.SelectSingleNode("/configuration/globalSettings/mailAuth").InnerText = mailsettings.Server.auth
        xml.SelectSingleNode("/configuration/globalSettings/mailUser").InnerText = mailsettings.Server.user
        xml.SelectSingleNode("/configuration/globalSettings/mailPass").InnerText = mailsettings.Server.pass
        xml.SelectSingleNode("/configuration/globalSettings/mailFrom").InnerText = mailsettings.Server.mailfrom
        xml.SelectSingleNode("/configuration/globalSettings/password").InnerText = EPLicence.loginpassword
        If Not xml.SelectSingleNode("/configuration/globalSettings/webTheme") Is Nothing Then
            ' If the element exists but http is Nothing, the stored theme is kept. If the element
            ' is missing, it is added as "0" whether or not http is set, so http.cssTheme is only
            ' stored from the next save onward.
            If http IsNot Nothing Then
                xml.SelectSingleNode("/configuration/globalSettings/webTheme").InnerText = http.cssTheme
            End If
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webTheme", "0", xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/webMode") Is Nothing Then
            ' This follows the same rule as webTheme: keep the stored mode when http is Nothing,
            ' and add "0" when the element is absent.
            If http IsNot Nothing Then
                xml.SelectSingleNode("/configuration/globalSettings/webMode").InnerText = http.webuiMode
            End If
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webMode", "0", xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/luaEngineStartUpDelay") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/luaEngineStartUpDelay").InnerText = Me.startLuaScriptDelay
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("luaEngineStartUpDelay", Me.startLuaScriptDelay, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays").InnerText = Me.keepsLogsForDays
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("keepsLogsForDays", Me.keepsLogsForDays, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/pfSyncTimerInterval") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/pfSyncTimerInterval").InnerText = Me.pfsynctimerinterval
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("pfSyncTimerInterval", Me.pfsynctimerinterval, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/pfDebounceInterval") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/pfDebounceInterval").InnerText = Me.pfdebounceinterval
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("pfDebounceInterval", Me.pfdebounceinterval, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/pfSyncLoggingLevel") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/pfSyncLoggingLevel").InnerText = Me.GlobalLoggingLevel
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("pfSyncLoggingLevel", Me.GlobalLoggingLevel, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/tcpControlLogging") Is Nothing Then
            ' An existing element is updated only when ControlProtocol is set; otherwise the
            ' previous value stays in the file.
            If ControlProtocol IsNot Nothing Then xml.SelectSingleNode("/configuration/globalSettings/tcpControlLogging").InnerText = Me.ControlProtocol.LoggingEnabled
        Else
            ' A new element receives False when ControlProtocol is Nothing. AndAlso
            ' short-circuits, so LoggingEnabled is never read from a null object.
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("tcpControlLogging", ControlProtocol IsNot Nothing AndAlso Me.ControlProtocol.LoggingEnabled, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/webPort") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/webPort").InnerText = Me.WebPort
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webPort", Me.WebPort, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/webApiLogging") Is Nothing Then
            If http IsNot Nothing Then xml.SelectSingleNode("/configuration/globalSettings/webApiLogging").InnerText = Me.http.LoggingEnabled
        Else
            ' This follows the same rule as tcpControlLogging. An existing element is left alone
            ' when http is Nothing, and a new one gets False in that case.
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webApiLogging", http IsNot Nothing AndAlso Me.http.LoggingEnabled, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/useEmberPlus") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/useEmberPlus").InnerText = Me.useEmberPlus
        Else
            ' A missing useEmberPlus is added as "false" rather than from Me.useEmberPlus. The
            ' field's own value is written only once the element exists, i.e. from the following
            ' save onward.
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useEmberPlus", "false", xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/useAxia") Is Nothing Then
            ' AxiaGpioObj is dereferenced in both branches, so it must be set even when the file
            ' lacks useAxia.
            xml.SelectSingleNode("/configuration/globalSettings/useAxia").InnerText = Me.AxiaGpioObj.useAxia
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useAxia", Me.AxiaGpioObj.useAxia, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/useSSL") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText = Me.useSSL
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useSSL", False, xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/sslCertPath") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText = Me.sslCertPath
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPath", "", xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/sslCertPass") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText = Me.sslCertPass
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPass", "", xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/syslogEnabled") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/syslogEnabled").InnerText = Me.syslogEnabled
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogEnabled", "false", xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress").InnerText = Me.syslogServer
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemoteAddress", "127.0.0.1", xml))
        End If
        If Not xml.SelectSingleNode("/configuration/globalSettings/syslogRemotePort") Is Nothing Then
            xml.SelectSingleNode("/configuration/globalSettings/syslogRemotePort").InnerText = Me.syslogPort
        Else
            xml.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemotePort", "514", xml))
        End If

        'Update blades
        Dim blades As XmlNodeList = xml.SelectNodes("configuration/globalSettings/wheatstoneBlade/blade")
        ' Blades are rebuilt only when the wheatstoneBlade container exists; without it,
        ' wheatstoneblades is not saved at all. The old blade children, collected by the query
        ' above, are detached first. The container then ends with one blade element per entry in
        ' wheatstoneblades, plus any non-blade children it already had.
        If xml.SelectSingleNode("configuration/globalSettings/wheatstoneBlade") IsNot Nothing Then
            Dim BladesnodeList As XmlNode = xml.SelectSingleNode("configuration/globalSettings/wheatstoneBlade")
            If blades.Count > 0 Then
                For i As Integer = 0 To blades.Count - 1
                    ' Removal goes by the items of the list captured before the loop, not by the
                    ' container's changing child positions. Each detach targets a specific old
                    ' blade node.
                    BladesnodeList.RemoveChild(blades.Item(i))
                Next
            End If
            ' For each entry, the key supplies guid and name and the value supplies the address.
            ' The enumeration order of wheatstoneblades decides the element order in the file.
            For Each blade In Me.wheatstoneblades
                Dim bladenode As XmlNode = xml.CreateNode(XmlNodeType.Element, "blade", "")
                bladenode.AppendChild(CreateSetting("address", blade.Value.address, xml))
                bladenode.AppendChild(CreateSetting("guid", blade.Key._guid, xml))
                bladenode.AppendChild(CreateSetting("name", blade.Key.name, xml))
                BladesnodeList.AppendChild(bladenode)
            Next
        End If
        Dim mailGroupNodes As XmlNodeList = xml.SelectNodes("configuration/globalSettings/mailGroups/mailGroup")
        ' The mailGroups container is not created here. It must exist whenever old groups are to
        ' be removed or new groups appended, otherwise RemoveChild or AppendChild is called on
        ' Nothing.
        Dim mailGroupNodeList As XmlNode = xml.SelectSingleNode("configuration/globalSettings/mailGroups")
        If mailGroupNodes.Count > 0 Then
            For i As Integer = 0 To mailGroupNodes.Count - 1
                mailGroupNodeList.RemoveChild(mailGroupNodes.Item(i))
            Next
        End If
        ' Each email group becomes one mailGroup element holding name, guid and an address list.
        ' For example, a group with two addresses yields two address children under a single
        ' addresss element. The container name is written as addresss, and changing it changes the
        ' stored format.
        For i As Integer = 0 To mailsettings.emailGroups.Count - 1
            Dim groupnode As XmlNode = xml.CreateNode(XmlNodeType.Element, "mailGroup", "")
            groupnode.AppendChild(CreateSetting("name", mailsettings.emailGroups.Item(i).groupname, xml))
            groupnode.AppendChild(CreateSetting("guid", mailsettings.emailGroups.Item(i)._guid, xml))
            Dim addresslistnode As XmlNode = xml.CreateNode(XmlNodeType.Element, "addresss", "")
            For i2 As Integer = 0 To mailsettings.emailGroups.Item(i).address.Count - 1
                addresslistnode.AppendChild(CreateSetting("address", mailsettings.emailGroups.Item(i).address.Item(i2), xml))
            Next
            groupnode.AppendChild(addresslistnode)
            mailGroupNodeList.AppendChild(groupnode)
        Next
        Dim nodeDM As XmlNode = xml.SelectSingleNode("configuration/RaldaLia")

        'Delete existing nodes to rebuild them with current array
        If Not xml.SelectSingleNode("configuration/globalSettings/UDPReceivers") Is Nothing Then
            ' Each of these sections is removed whole and regenerated below from live state, so
            ' entries for channels that no longer exist disappear. The queries match only direct
            ' children of globalSettings. The PathfinderCoreInstances lists nested inside sync
            ' groups are not matched here; they go away with their parent PathfinderCoreSyncGroups
            ' section.
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/UDPReceivers"))
        End If
        If Not xml.SelectSingleNode("configuration/globalSettings/TCPReceivers") Is Nothing Then
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/TCPReceivers"))
        End If
        If Not xml.SelectSingleNode("configuration/globalSettings/PathfinderCoreInstances") Is Nothing Then
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/PathfinderCoreInstances"))
        End If
        If Not xml.SelectSingleNode("configuration/globalSettings/TCPClientReceivers") Is Nothing Then
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/TCPClientReceivers"))
        End If
        If Not xml.SelectSingleNode("configuration/globalSettings/AxiaReceivers") Is Nothing Then
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/AxiaReceivers"))
        End If
        Dim TimerNodeList As XmlNode
        If Not xml.SelectSingleNode("configuration/globalSettings/EventTimers") Is Nothing Then
            TimerNodeList = xml.SelectSingleNode("configuration/globalSettings/EventTimers")
            ' The Timers and Watchers sections are held in a variable only so they can be passed
            ' to RemoveChild; they are rebuilt from the engine like the others.
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(TimerNodeList)
        End If
        Dim WatcherNodeList As XmlNode
        If Not xml.SelectSingleNode("configuration/globalSettings/Watchers") Is Nothing Then
            WatcherNodeList = xml.SelectSingleNode("configuration/globalSettings/Watchers")
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(WatcherNodeList)
        End If
        If Not xml.SelectSingleNode("configuration/globalSettings/WheatstoneReceivers") Is Nothing Then
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/WheatstoneReceivers"))
        End If
        If Not xml.SelectSingleNode("configuration/globalSettings/EmberPlusReceivers") Is Nothing Then
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/EmberPlusReceivers"))
        End If
        If Not xml.SelectSingleNode("configuration/globalSettings/ZettaReceivers") Is Nothing Then
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/ZettaReceivers"))
        End If
        If Not xml.SelectSingleNode("configuration/globalSettings/Redundancy") Is Nothing Then
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/Redundancy"))
        End If
        If Not xml.SelectSingleNode("configuration/globalSettings/PathfinderCoreSyncGroups") Is Nothing Then
            xml.SelectSingleNode("configuration/globalSettings").RemoveChild(xml.SelectSingleNode("configuration/globalSettings/PathfinderCoreSyncGroups"))
        End If

        ' Channels are split by their Type string. A channel whose Type matches none of these
        ' eight values is not written anywhere in the file. Each filter calls GetDataChannels
        ' again and works on its own list copy.
        Dim udprx = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "udp")
        Dim tcprx = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "tcpServer")
        Dim tcpclientrx = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "tcpClient")
        Dim axiarx = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "axia")
        Dim timerrx = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "eventTimer")
        Dim watcherrx = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "fileWatcher")
        Dim ztrx = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "zettaClient")
        Dim pfx = luaEngine.GetDataChannels.ToList.FindAll(Function(x) x.Type = "pfCoreClient")

        ' The section containers are built detached from the document and attached to
        ' globalSettings only at the end, after their children are filled.
        Dim udpnode As XmlNode = xml.CreateNode(XmlNodeType.Element, "UDPReceivers", "")
        Dim tcpclientnode As XmlNode = xml.CreateNode(XmlNodeType.Element, "TCPClientReceivers", "")
        Dim tcpnode As XmlNode = xml.CreateNode(XmlNodeType.Element, "TCPReceivers", "")
        Dim axianode As XmlNode = xml.CreateNode(XmlNodeType.Element, "AxiaReceivers", "")
        ' No entries are ever added to the Wheatstone or EmberPlus containers. They are saved as
        ' empty elements, replacing whatever those sections held before.
        Dim wsnode As XmlNode = xml.CreateNode(XmlNodeType.Element, "WheatstoneReceivers", "")
        Dim emthernodes As XmlNode = xml.CreateNode(XmlNodeType.Element, "EmberPlusReceivers", "")
        Dim eventtimernodes As XmlNode = xml.CreateNode(XmlNodeType.Element, "EventTimers", "")
        Dim watchernodes As XmlNode = xml.CreateNode(XmlNodeType.Element, "Watchers", "")
        Dim zettanodes As XmlNode = xml.CreateNode(XmlNodeType.Element, "ZettaReceivers", "")
        Dim pfnodes As XmlNode = xml.CreateNode(XmlNodeType.Element, "PathfinderCoreInstances", "")

        ' Redundancy is written from redundantServer on every save, with the remote peer's address
        ' and port in a nested RemoteClient element.
        Dim rednode As XmlNode = xml.CreateNode(XmlNodeType.Element, "Redundancy", "")
        rednode.AppendChild(CreateSetting("Enabled", Me.redundantServer.Enabled, xml))
        rednode.AppendChild(CreateSetting("LoggingEnabled", Me.redundantServer.LoggingEnabled, xml))
        ' PreferredState is stored as its numeric enum value, while ControlMode is stored by name.
        ' Code that reads the file has to parse the two differently. Enum.GetName returns Nothing
        ' for a ControlMode value not defined in MivoTec.ControlMode.
        rednode.AppendChild(CreateSetting("StartupMode", CInt(Me.redundantServer.PreferredState), xml))
        rednode.AppendChild(CreateSetting("ServerPort", Me.redundantServer.BindPort, xml))
        rednode.AppendChild(CreateSetting("ServerAdapter", Me.redundantServer.BindAdapter, xml))
        rednode.AppendChild(CreateSetting("InitialTimeout", Me.redundantServer.Timeout, xml))
        rednode.AppendChild(CreateSetting("ControlMode", System.Enum.GetName(GetType(MivoTec.ControlMode), Me.redundantServer.ControlMode), xml))
        Dim remoteclientnode As XmlNode = xml.CreateNode(XmlNodeType.Element, "RemoteClient", "")
        ' ConnectAddress is converted with ToString, so it must not be Nothing.
        remoteclientnode.AppendChild(CreateSetting("Address", Me.redundantServer.ConnectAddress.ToString, xml))
        remoteclientnode.AppendChild(CreateSetting("Port", Me.redundantServer.ConnectPort, xml))
        rednode.AppendChild(remoteclientnode)

        For i As Integer = 0 To ztrx.Count - 1
            Dim zettanode As XmlNode = xml.CreateNode(XmlNodeType.Element, "ZettaReceiver", "")
            ' TryCast returns Nothing when a channel whose Type is "zettaClient" is not actually a
            ' ZettaClientDataChannel, and the member access then throws. The Type string and the
            ' class must agree; the same holds for every cast in the loops below.
            zettanode.AppendChild(CreateSetting("Username", TryCast(ztrx.Item(i), ZettaClientDataChannel).Username, xml))
            zettanode.AppendChild(CreateSetting("Enabled", TryCast(ztrx.Item(i), ZettaClientDataChannel).Enabled, xml))
            zettanode.AppendChild(CreateSetting("Password", TryCast(ztrx.Item(i), ZettaClientDataChannel).Password, xml))
            zettanode.AppendChild(CreateSetting("Address", TryCast(ztrx.Item(i), ZettaClientDataChannel).IPAddress.ToString, xml))
            zettanode.AppendChild(CreateSetting("Port", TryCast(ztrx.Item(i), ZettaClientDataChannel).Port.ToString, xml))
            zettanode.AppendChild(CreateSetting("LoggingEnabled", TryCast(ztrx.Item(i), ZettaClientDataChannel).LoggingEnabled, xml))
            zettanode.AppendChild(CreateSetting("AlertingEnabled", TryCast(ztrx.Item(i), ZettaClientDataChannel).AlertingEnabled, xml))
            zettanode.AppendChild(CreateSetting("IgnoreQueueChanges", TryCast(ztrx.Item(i), ZettaClientDataChannel).ignoreQueueChanges, xml))
            ' The "EventTimer: " prefix is stripped if present, e.g. "EventTimer: Main" is stored
            ' as "Main". A name without the prefix is stored unchanged.
            zettanode.AppendChild(CreateSetting("Name", TryCast(ztrx.Item(i), ZettaClientDataChannel).Name.Replace("EventTimer: ", ""), xml))
            zettanode.AppendChild(CreateSetting("Id", TryCast(ztrx.Item(i), ZettaClientDataChannel).Id, xml))

            Dim sitesnode As XmlNode = xml.CreateNode(XmlNodeType.Element, "ZettaSites", "")
            ' Each site of this client becomes a ZettaSite element with its id and name. The
            ' ZettaSites element is written even when the list is empty.
            For j As Integer = 0 To TryCast(ztrx.Item(i), ZettaClientDataChannel).myzettasites.Count - 1
                Dim sitenode As XmlNode = xml.CreateNode(XmlNodeType.Element, "ZettaSite", "")
                sitenode.AppendChild(CreateSetting("Id", TryCast(ztrx.Item(i), ZettaClientDataChannel).myzettasites(j).id, xml))
                sitenode.AppendChild(CreateSetting("Name", TryCast(ztrx.Item(i), ZettaClientDataChannel).myzettasites(j).name, xml))
                sitesnode.AppendChild(sitenode)
            Next

            zettanode.AppendChild(sitesnode)
            zettanodes.AppendChild(zettanode)
        Next

        For i As Integer = 0 To timerrx.Count - 1
            Dim timernode As XmlNode = xml.CreateNode(XmlNodeType.Element, "EventTimer", "")
            timernode.AppendChild(CreateSetting("Time", TryCast(timerrx.Item(i), LuaTimer).Time.ToString, xml))
            timernode.AppendChild(CreateSetting("Enabled", TryCast(timerrx.Item(i), LuaTimer).Enabled, xml))
            timernode.AppendChild(CreateSetting("LoggingEnabled", TryCast(timerrx.Item(i), LuaTimer).LoggingEnabled, xml))
            ' Timer names are saved without the "EventTimer: " prefix, using the same stripping as
            ' the Zetta names above.
            timernode.AppendChild(CreateSetting("Name", TryCast(timerrx.Item(i), LuaTimer).Name.Replace("EventTimer: ", ""), xml))
            timernode.AppendChild(CreateSetting("Id", TryCast(timerrx.Item(i), LuaTimer).Id, xml))
            eventtimernodes.AppendChild(timernode)
        Next
        For i As Integer = 0 To watcherrx.Count - 1
            Dim watchernode As XmlNode = xml.CreateNode(XmlNodeType.Element, "Watcher", "")
            watchernode.AppendChild(CreateSetting("Path", TryCast(watcherrx.Item(i), FileWatcherDataChannel).FilePath.ToString, xml))
            watchernode.AppendChild(CreateSetting("Filter", TryCast(watcherrx.Item(i), FileWatcherDataChannel).Filter.ToString, xml))
            ' The watcher's isEnabled property is written under the element name Enabled, matching
            ' the other channel types.
            watchernode.AppendChild(CreateSetting("Enabled", TryCast(watcherrx.Item(i), FileWatcherDataChannel).isEnabled, xml))
            watchernode.AppendChild(CreateSetting("LoggingEnabled", TryCast(watcherrx.Item(i), FileWatcherDataChannel).LoggingEnabled, xml))
            watchernode.AppendChild(CreateSetting("Name", TryCast(watcherrx.Item(i), FileWatcherDataChannel).Name, xml))
            watchernode.AppendChild(CreateSetting("Id", TryCast(watcherrx.Item(i), FileWatcherDataChannel).Id, xml))
            watchernodes.AppendChild(watchernode)
        Next

        For i As Integer = 0 To axiarx.Count - 1
            Dim axianode2 As XmlNode = xml.CreateNode(XmlNodeType.Element, "AxiaReceiver", "")
            axianode2.AppendChild(CreateSetting("IpAddress", TryCast(axiarx.Item(i), AxiaRxDataChannel).IPAddress.ToString, xml))
            axianode2.AppendChild(CreateSetting("Port", TryCast(axiarx.Item(i), AxiaRxDataChannel).Port, xml))
            axianode2.AppendChild(CreateSetting("LoggingEnabled", TryCast(axiarx.Item(i), AxiaRxDataChannel).LoggingEnabled, xml))
            axianode2.AppendChild(CreateSetting("Name", TryCast(axiarx.Item(i), AxiaRxDataChannel).Name, xml))
            axianode2.AppendChild(CreateSetting("Id", TryCast(axiarx.Item(i), AxiaRxDataChannel).Id, xml))
            axianode.AppendChild(axianode2)
        Next

        For i As Integer = 0 To udprx.Count - 1
            Dim udpnode2 As XmlNode = xml.CreateNode(XmlNodeType.Element, "UDPReceiver", "")
            ' LoggingEnabled, Name, Id and Port are read through the common channel type; only
            ' Enabled needs the UdpRxDataChannel cast.
            udpnode2.AppendChild(CreateSetting("LoggingEnabled", udprx.Item(i).LoggingEnabled, xml))
            udpnode2.AppendChild(CreateSetting("Enabled", TryCast(udprx.Item(i), UdpRxDataChannel).Enabled, xml))
            udpnode2.AppendChild(CreateSetting("Name", udprx.Item(i).Name, xml))
            udpnode2.AppendChild(CreateSetting("Id", udprx.Item(i).Id, xml))
            udpnode2.AppendChild(CreateSetting("Port", udprx.Item(i).Port, xml))
            udpnode.AppendChild(udpnode2)
        Next

        For i As Integer = 0 To tcprx.Count - 1
            Dim tcpswrx As XmlNode = xml.CreateNode(XmlNodeType.Element, "TCPReceiver", "")
            tcpswrx.AppendChild(CreateSetting("LoggingEnabled", tcprx.Item(i).LoggingEnabled, xml))
            ' The TCP server receivers follow the same layout as the UDP ones, with Enabled taken
            ' from TcpRxServerDataChannel.
            tcpswrx.AppendChild(CreateSetting("Enabled", TryCast(tcprx.Item(i), TcpRxServerDataChannel).Enabled, xml))
            tcpswrx.AppendChild(CreateSetting("Name", tcprx.Item(i).Name, xml))
            tcpswrx.AppendChild(CreateSetting("Id", tcprx.Item(i).Id, xml))
            tcpswrx.AppendChild(CreateSetting("Port", tcprx.Item(i).Port, xml))
            tcpnode.AppendChild(tcpswrx)
        Next


        For i As Integer = 0 To tcpclientrx.Count - 1
            Dim tcpclientrx2 As XmlNode = xml.CreateNode(XmlNodeType.Element, "TCPClientReceiver", "")
            tcpclientrx2.AppendChild(CreateSetting("LoggingEnabled", tcpclientrx.Item(i).LoggingEnabled, xml))
            tcpclientrx2.AppendChild(CreateSetting("Enabled", TryCast(tcpclientrx.Item(i), TcpRxClientDataChannel).Enabled, xml))
            tcpclientrx2.AppendChild(CreateSetting("Name", tcpclientrx.Item(i).Name, xml))
            tcpclientrx2.AppendChild(CreateSetting("Id", tcpclientrx.Item(i).Id, xml))
            tcpclientrx2.AppendChild(CreateSetting("Port", tcpclientrx.Item(i).Port, xml))
            tcpclientrx2.AppendChild(CreateSetting("Address", TryCast(tcpclientrx.Item(i), TcpRxClientDataChannel).IPAddress.ToString, xml))
            ' Carriage returns and tabs are stored as the two-character text \r and \t, so the
            ' message stays on one line of element text. The replacements run left to right, so
            ' vbCr is replaced before vbCrLf is searched for. For example, "A" & vbCrLf & "B" &
            ' vbTab is stored as "A\r" & vbLf & "B\t". The keep-alive message below goes through
            ' the same chain.
            tcpclientrx2.AppendChild(CreateSetting("InitMsg", TryCast(tcpclientrx.Item(i), TcpRxClientDataChannel).InitMsg.Replace(vbCr, "\r").Replace(vbCrLf, "\n").Replace(vbTab, "\t"), xml))
            tcpclientrx2.AppendChild(CreateSetting("KeepAliveEnabled", TryCast(tcpclientrx.Item(i), TcpRxClientDataChannel).KeepAliveEnabled, xml))
            tcpclientrx2.AppendChild(CreateSetting("KeepAliveMsg", TryCast(tcpclientrx.Item(i), TcpRxClientDataChannel).KeepAliveMsg.Replace(vbCr, "\r").Replace(vbCrLf, "\n").Replace(vbTab, "\t"), xml))
            tcpclientrx2.AppendChild(CreateSetting("KeepAliveInterval", TryCast(tcpclientrx.Item(i), TcpRxClientDataChannel).KeepAliveInterval, xml))
            tcpclientnode.AppendChild(tcpclientrx2)
        Next

        For i As Integer = 0 To pfx.Count - 1
            Dim pfnode2 As XmlNode = xml.CreateNode(XmlNodeType.Element, "PathfinderCore", "")
            pfnode2.AppendChild(CreateSetting("LoggingEnabled", pfx.Item(i).LoggingEnabled, xml))
            pfnode2.AppendChild(CreateSetting("AlertingEnabled", TryCast(pfx.Item(i), PathfinderCoreDataChannel).AlertingEnabled, xml))
            ' AwaitAllServices is filled from AllServicesLoaded and its delay from
            ' AllServiceLoadedDelay, so the stored element names differ from the property names.
            pfnode2.AppendChild(CreateSetting("AwaitAllServices", TryCast(pfx.Item(i), PathfinderCoreDataChannel).AllServicesLoaded, xml))
            pfnode2.AppendChild(CreateSetting("AwaitAllServicesDelayTime", TryCast(pfx.Item(i), PathfinderCoreDataChannel).AllServiceLoadedDelay, xml))
            pfnode2.AppendChild(CreateSetting("Enabled", TryCast(pfx.Item(i), PathfinderCoreDataChannel).Enabled, xml))
            pfnode2.AppendChild(CreateSetting("Name", pfx.Item(i).Name, xml))
            pfnode2.AppendChild(CreateSetting("Id", pfx.Item(i).Id, xml))
            pfnode2.AppendChild(CreateSetting("Port", pfx.Item(i).Port, xml))
            pfnode2.AppendChild(CreateSetting("HttpPort", TryCast(pfx.Item(i), PathfinderCoreDataChannel).HttpPort.ToString, xml))
            pfnode2.AppendChild(CreateSetting("Address", TryCast(pfx.Item(i), PathfinderCoreDataChannel).IPAddress.ToString, xml))
            ' The InitMsg and KeepAliveMsg values use the same escape chain as the TCP client
            ' receivers, so both channel types store messages the same way.
            pfnode2.AppendChild(CreateSetting("InitMsg", TryCast(pfx.Item(i), PathfinderCoreDataChannel).InitMsg.Replace(vbCr, "\r").Replace(vbCrLf, "\n").Replace(vbTab, "\t"), xml))
            pfnode2.AppendChild(CreateSetting("KeepAliveEnabled", TryCast(pfx.Item(i), PathfinderCoreDataChannel).KeepAliveEnabled, xml))
            pfnode2.AppendChild(CreateSetting("KeepAliveMsg", TryCast(pfx.Item(i), PathfinderCoreDataChannel).KeepAliveMsg.Replace(vbCr, "\r").Replace(vbCrLf, "\n").Replace(vbTab, "\t"), xml))
            pfnode2.AppendChild(CreateSetting("KeepAliveInterval", TryCast(pfx.Item(i), PathfinderCoreDataChannel).KeepAliveInterval, xml))
            pfnode2.AppendChild(CreateSetting("PriorityLevel", TryCast(pfx.Item(i), PathfinderCoreDataChannel).PriorityLevel, xml))
            pfnode2.AppendChild(CreateSetting("Username", TryCast(pfx.Item(i), PathfinderCoreDataChannel).Username, xml))
            pfnode2.AppendChild(CreateSetting("Password", TryCast(pfx.Item(i), PathfinderCoreDataChannel).Password, xml))
            pfnodes.AppendChild(pfnode2)
        Next

        ' Sync groups come from PFCoreSyncGroups rather than the Lua engine. Each group nests its
        ' member instances and its synced properties.
        Dim pfSyncGroupsNode As XmlNode = xml.CreateNode(XmlNodeType.Element, "PathfinderCoreSyncGroups", "")

        For i As Integer = 0 To PFCoreSyncGroups.Count - 1
            Dim pfSyncGroupNode As XmlNode = xml.CreateNode(XmlNodeType.Element, "PathfinderCoreSyncGroup", "")
            pfSyncGroupNode.AppendChild(CreateSetting("Id", PFCoreSyncGroups.Item(i).Id, xml))
            pfSyncGroupNode.AppendChild(CreateSetting("Name", PFCoreSyncGroups.Item(i).Name, xml))
            pfSyncGroupNode.AppendChild(CreateSetting("Enabled", PFCoreSyncGroups.Item(i).Enabled, xml))
            pfSyncGroupNode.AppendChild(CreateSetting("SettleTimeSecs", PFCoreSyncGroups.Item(i).SettleTimeSecs, xml))
            pfSyncGroupNode.AppendChild(CreateSetting("OneTimeSync", PFCoreSyncGroups.Item(i).isOneTimeSync, xml))
            pfSyncGroupNode.AppendChild(CreateSetting("LoggingLevel", PFCoreSyncGroups.Item(i).LoggingLevel, xml))
            Dim pfSyncInstanceListNode As XmlNode = xml.CreateNode(XmlNodeType.Element, "PathfinderCoreInstances", "")

            For k As Integer = 0 To PFCoreSyncGroups.Item(i).PathfinderCoreClients.Count - 1
                ' Each client in the group is written as its own PathfinderCoreInstance element,
                ' taking the list item directly as the value.
                pfSyncInstanceListNode.AppendChild(CreateSetting("PathfinderCoreInstance", PFCoreSyncGroups.Item(i).PathfinderCoreClients.Item(k), xml))
            Next

            pfSyncGroupNode.AppendChild(pfSyncInstanceListNode)
            Dim pfSyncPropertiesNode As XmlNode = xml.CreateNode(XmlNodeType.Element, "Properties", "")

            For j As Integer = 0 To PFCoreSyncGroups.Item(i).Properties.Count - 1
                Dim pfPropertyNode As XmlNode = xml.CreateNode(XmlNodeType.Element, "Property", "")
                pfPropertyNode.AppendChild(CreateSetting("Path", PFCoreSyncGroups.Item(i).Properties.Item(j).PropertyPath, xml))
                pfPropertyNode.AppendChild(CreateSetting("Value", PFCoreSyncGroups.Item(i).Properties.Item(j).PropertyValues, xml))
                pfPropertyNode.AppendChild(CreateSetting("Debounce", PFCoreSyncGroups.Item(i).Properties.Item(j).Debounce, xml))
                pfPropertyNode.AppendChild(CreateSetting("CaseSensitive", PFCoreSyncGroups.Item(i).Properties.Item(j).caseSensitive, xml))
                ' ReadOnlyInstances is flattened into one comma-separated string, e.g. instances a
                ' and b give "a,b", and an empty list gives an empty string.
                pfPropertyNode.AppendChild(CreateSetting("ReadOnlyInstances", String.Join(",", PFCoreSyncGroups.Item(i).Properties.Item(j).readOnlyInstances), xml))
                pfSyncPropertiesNode.AppendChild(pfPropertyNode)
            Next

            pfSyncGroupNode.AppendChild(pfSyncPropertiesNode)
            pfSyncGroupsNode.AppendChild(pfSyncGroupNode)
        Next

        ' The append order fixes the order of these sections at the end of globalSettings, after
        ' every single-value setting, whatever their position in the loaded file.
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(udpnode)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(tcpclientnode)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(tcpnode)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(axianode)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(wsnode)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(emthernodes)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(eventtimernodes)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(watchernodes)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(zettanodes)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(pfnodes)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(pfSyncGroupsNode)
        xml.SelectSingleNode("configuration/globalSettings").AppendChild(rednode)

        ' This overwrites Settings.xml in one call; every earlier step changed only the in-memory
        ' document.
        xml.Save(My.Application.Info.DirectoryPath & "\Settings.xml")

        'save rules to json file
        Dim workflows As List(Of Workflow) = rulesEngine.GetWorkflows
        ' Rules are saved only after the XML save returned. Each workflow goes to
        ' rules\<WorkflowName>.json, so two workflows with the same name write the same file and
        ' the later one wins. Files are only written here, never deleted.
        For i As Integer = 0 To workflows.Count - 1
            Dim name As String = workflows(i).WorkflowName
            Dim actionarray As New Newtonsoft.Json.Linq.JArray
            Try
                ' The single serialized workflow is wrapped in [ and ] so the file holds a JSON
                ' array of one workflow. For example, a workflow named Main produces
                ' rules\Main.json containing a bracket, the indented object and a closing bracket.
                System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\rules\" & name & ".json", "[" & vbCrLf & JsonConvert.SerializeObject(workflows(i), Newtonsoft.Json.Formatting.Indented) & vbCrLf & "]")
            Catch ex As Exception
                ' A failed write, such as a missing rules folder or a name not valid in a path, is
                ' logged by workflow name only, without the exception details. The loop then
                ' continues with the next workflow.
                logger.Error("Unable to Save Workflow JSON - " & name)
            End Try
        Next

    End Sub
End Class
