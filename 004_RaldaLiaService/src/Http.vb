' Wraps a WebSocketSharp HttpServer, pushes text and bytes to its WebSocket sessions, and handles
' the login and page helpers used around it. Recipients are picked by per-session flags or groups
' on the "/" service, or by subscription id on "/pfCoreClient". StartCpuBroadcast starts a timer
' that sends performance-counter JSON to "/" every five seconds until Stop disposes it.
' readCookies matches the JSESSIONID cookie to a stored session in the LiteDB "cookies"
' collection, checks its expiry and fills the ExtendedCookie that checkIsLoggedIn and
' checkIsLoggedInandAdmin read afterwards. Most members use db and httpsv directly, so both must
' hold values before they run.
Imports System.Globalization
Imports System.Text
Imports System.Xml
Imports RaldaLiaPrototypes.DMService
Imports RaldaLiaPrototypes.DMWebsockets
Imports HtmlAgilityPack
Imports LiteDB
Imports log4net
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp.Net
Imports WebSocketSharp.Server

Partial Public Class Http
    ''' <summary>
    ''' Shared LiteDB store: sessions are kept in the "cookies" collection and accounts in "users".
    ''' </summary>
    Public db As LiteDatabase
    Public logger As ILog
    ''' <summary>
    ''' Holds Nothing until StartCpuBroadcast runs, which is why Stop disposes it through ?.
    ''' </summary>
    Private cpuBroadcastTimer As System.Timers.Timer
    Private httpsv As HttpServer
    ''' <summary>
    ''' Read only by sendIndexPageLoggedInString; any value other than dark gives the light CSS.
    ''' </summary>
    Public cssTheme As bootstrapTheme

    ''' <summary>
    ''' Sends the text to every "/" session, then BroadcastDebugMessage sends it again to sessions
    ''' flagged for debug, so those sessions receive it twice.
    ''' </summary>
    Public Sub BroadcastMessage(ByVal message As String)
        ' A channel's last status change may come after the web server stopped: nothing is sent then.
        If Not httpsv Is Nothing AndAlso httpsv.IsListening Then
            If Not httpsv.WebSocketServices("/") Is Nothing Then httpsv.WebSocketServices("/").Sessions.Broadcast(message)
            BroadcastDebugMessage(message)
        End If
    End Sub

    Public Sub DisconnectWebSockets()
        httpsv.RemoveWebSocketService("/")
    End Sub

    ''' <summary>
    ''' Each session is cast to raldaliasocket to read its SendDebugMessage flag, and matching ones
    ''' are sent through their own WebSocket rather than through Broadcast.
    ''' </summary>
    Public Sub BroadcastDebugMessage(ByVal message As String)
        If Not httpsv.WebSocketServices("/") Is Nothing Then
            For i = 0 To httpsv.WebSocketServices("/").Sessions.Count - 1
                Dim socket As raldaliasocket = TryCast(httpsv.WebSocketServices("/").Sessions.Sessions(i), raldaliasocket)
                If socket.SendDebugMessage = True Then httpsv.WebSocketServices("/").Sessions.Sessions(i).Context.WebSocket.Send(message)
            Next
        End If
    End Sub


    ''' <summary>
    ''' AutoReset makes the 5000 ms interval repeat, so BroadcastCpuData runs every five seconds on
    ''' a thread-pool thread until the timer is disposed.
    ''' </summary>
    Public Sub StartCpuBroadcast()
        cpuBroadcastTimer = New Timers.Timer(5000)
        AddHandler cpuBroadcastTimer.Elapsed, AddressOf BroadcastCpuData
        cpuBroadcastTimer.AutoReset = True
        cpuBroadcastTimer.Start()
    End Sub


    Private Sub BroadcastCpuData(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' Building the JSON takes at least half a second because GetUsage sleeps while sampling,
        ' so the server state is checked only after that.
        Dim jsonData As String = BuildCpuStatusJson()
        ' A tick may come after the web sockets were removed or the server stopped.
        If httpsv.IsListening AndAlso httpsv.WebSocketServices("/") IsNot Nothing Then httpsv.WebSocketServices("/").Sessions.Broadcast(jsonData)
    End Sub

    ''' <summary>
    ''' Puts the process name, total physical memory, CPU and RAM figures from GetUsage and the
    ''' uptime into a JSON array holding one object with a single "CPU" property.
    ''' </summary>
    Public Shared Function BuildCpuStatusJson() As String
        Using cp As Process = Process.GetCurrentProcess()

            Dim conversion As Double = 0.9765625

            Dim availableMemory As Long
            Using counter As New PerformanceCounter("Process", "Working Set - Private", cp.ProcessName)
                availableMemory = counter.RawValue
            End Using
            ' GetUsage returns an anonymous type as Object, so .CPU, .RAM and .TOTAL below are
            ' resolved by late binding at run time.
            Dim cpuPerc As Object = GetUsage("RaldaLiaService")
            Dim uptime As TimeSpan = Date.Now - cp.StartTime
            ' Custom TimeSpan format: 1 day, 2 hours, 3 minutes and 4 seconds gives "1d 2h 3m 4s";
            ' days are not capped and hours run 0 to 23.
            Dim uptstr As String = String.Format("{0:%d}d {0:%h}h {0:%m}m {0:%s}s", uptime)

            Dim jsonData As New JArray
            jsonData.Add(New JObject(New JProperty("CPU", New JObject(
                                     New JProperty("ProcessName", cp.ProcessName),
                                     New JProperty("TotalMemory", ((My.Computer.Info.TotalPhysicalMemory * conversion) * 0.000001).ToString("F1") & " MB"),
                                     New JProperty("CpuUsage", cpuPerc.CPU),
                                     New JProperty("RamUsage", Math.Round(cpuPerc.RAM, 0)),
                                     New JProperty("TotalCPU", cpuPerc.TOTAL),
                                     New JProperty("ServiceUptime", uptstr)))
            ))
            Return jsonData.ToString
        End Using
    End Function

    ''' <summary>
    ''' Only "/pfCoreClient" sessions whose SubScriptionID equals id receive the message.
    ''' </summary>
    Public Sub BroadcastPFCoreMessage(ByVal message As String, ByVal id As Integer)
        If Not httpsv.WebSocketServices("/pfCoreClient") Is Nothing Then
            For i = 0 To httpsv.WebSocketServices("/pfCoreClient").Sessions.Count - 1
                Dim socket As pfcoresocket = TryCast(httpsv.WebSocketServices("/pfCoreClient").Sessions.Sessions(i), pfcoresocket)
                If socket.SubScriptionID = id Then httpsv.WebSocketServices("/pfCoreClient").Sessions.Sessions(i).Context.WebSocket.Send(message)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Process counter instances share the executable name with suffixes such as "#1" when several
    ''' processes have that name, so each candidate's "ID Process" counter is compared with this
    ''' process id. If none matches, the name passed in is used unchanged.
    ''' </summary>
    Public Shared Function GetUsage(name As String)
        Dim currentProcess = System.Diagnostics.Process.GetCurrentProcess()

        For Each instance As String In New System.Diagnostics.PerformanceCounterCategory("Process").GetInstanceNames()
            If instance.StartsWith(currentProcess.ProcessName) Then
                Using processId As New System.Diagnostics.PerformanceCounter("Process", "ID Process", instance, True)
                    If currentProcess.Id = CInt(processId.RawValue) Then
                        name = instance
                        Exit For
                    End If
                End Using
            End If
        Next

        Using cpu As New System.Diagnostics.PerformanceCounter("Process", "% Processor Time", name, True),
              cpuTotal As New System.Diagnostics.PerformanceCounter("Processor", "% Processor Time", "_Total"),
              ram As New System.Diagnostics.PerformanceCounter("Process", "Private Bytes", name, True)

            ' A rate counter's first NextValue returns 0 because it needs two samples; these calls
            ' set the baseline and the sleep below sets the sampling window.
            cpu.NextValue()
            ram.NextValue()
            cpuTotal.NextValue()

            System.Threading.Thread.Sleep(500) ' Increase the sampling period

            ' Process "% Processor Time" can reach 100 times the core count, so dividing by
            ' ProcessorCount scales it to the whole machine: 150 on 4 cores gives 37.5. Private
            ' Bytes is divided by 1024 twice, so 52428800 bytes gives 50.
            Return New With {
                .CPU = Math.Round(cpu.NextValue() / Environment.ProcessorCount, 2),
                .RAM = Math.Round(ram.NextValue() / 1024 / 1024, 2),
                .TOTAL = cpuTotal.NextValue()
            }
        End Using
    End Function

    Public Sub BroadcastMeterMessage(ByVal message As Byte())
        For i = 0 To httpsv.WebSocketServices("/").Sessions.Count - 1
        Next
    End Sub

    ''' <summary>
    ''' Unlike the string overload, this sends the bytes to every "/" session without checking
    ''' whether the server is listening.
    ''' </summary>
    Public Sub BroadcastMessage(ByVal message As Byte())
        httpsv.WebSocketServices("/").Sessions.Broadcast(message)
    End Sub

    ''' <summary>
    ''' Only "/" sessions whose subscribedSyncGroups contains the group name receive the message.
    ''' </summary>
    Public Sub sendSubPfSyncMessage(ByVal group As String, ByVal message As String)
        For i = 0 To httpsv.WebSocketServices("/").Sessions.Count - 1
            Dim socket As raldaliasocket = TryCast(httpsv.WebSocketServices("/").Sessions.Sessions(i), raldaliasocket)
            If socket.subscribedSyncGroups.Contains(group) Then httpsv.WebSocketServices("/").Sessions.Sessions(i).Context.WebSocket.Send(message)
        Next
    End Sub

    ''' <summary>
    ''' Sends only to "/" sessions whose SendAxiaMessage flag is True.
    ''' </summary>
    Public Sub BroadcastAxiaMessage(ByVal message As String)
        For i = 0 To httpsv.WebSocketServices("/").Sessions.Count - 1
            Dim socket As raldaliasocket = TryCast(httpsv.WebSocketServices("/").Sessions.Sessions(i), raldaliasocket)
            If socket.SendAxiaMessage = True Then httpsv.WebSocketServices("/").Sessions.Sessions(i).Context.WebSocket.Send(message)
        Next
    End Sub

    ''' <summary>
    ''' A MemoryStream is returned whole through ToArray, whatever its Position; any other stream is
    ''' copied from its current position to the end.
    ''' </summary>
    Public Function ReadAllBytes(ByVal instream As IO.Stream) As Byte()
        If TypeOf instream Is IO.MemoryStream Then : Return DirectCast(instream, IO.MemoryStream).ToArray()
        Else
            Using memoryStream As New IO.MemoryStream()
                instream.CopyTo(memoryStream)
                Return memoryStream.ToArray()
            End Using
        End If
    End Function

    ''' <summary>
    ''' The result depends only on isAdmin; login state is not consulted.
    ''' </summary>
    Public Function checkIsLoggedInandAdmin(ByVal rpuser As ExtendedCookie)
        If rpuser.isAdmin = True Then Return True Else Return False
    End Function

    Public Function checkIsLoggedIn(user As ExtendedCookie)
        If user.isLoggedin = True Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Returns False only when a stored session is found but has expired, after flagging it in the
    ''' database. A missing JSESSIONID or an unknown session id returns True with the header left
    ''' unauthenticated, so callers must read isLoggedin rather than the return value.
    ''' </summary>
    Public Function readCookies(ByVal header As ExtendedCookie) As Boolean
        Console.WriteLine("readCookies()")
        Dim headerCookies As Dictionary(Of String, String) = cookieCollectionToList(header.cookie)
        If headerCookies.ContainsKey("JSESSIONID") = True Then
            Dim cookie As RPCookie = Helpers.getTokenBySessionID(db, headerCookies("JSESSIONID"))
            If Not cookie Is Nothing Then
                header.sessionid = cookie.SessionID
                ' The user tied to the session id is tried first; only when there is none is a
                ' user named by the cookie's adGroup looked up.
                Dim user As csuser = getUserFromSessionID(db, header)
                If user Is Nothing Then
                    user = getUserFromCookie(cookie.adGroup)
                    header.user = user
                    If user IsNot Nothing Then header.isAdmin = user.isAdmin
                End If
                Dim userCookie As New CookieUser
                userCookie.cookie = cookie
                Dim exDate As DateTime
                ' Expirey must match "dd-MM-yyyy HH:mm:ss". On a parse failure exDate stays
                ' DateTime.MinValue, so the comparison below treats the session as expired.
                DateTime.TryParseExact(cookie.Expirey, "dd-MM-yyyy HH:mm:ss", New CultureInfo("en-us"), DateTimeStyles.None, exDate)
                If DateTime.Compare(exDate, DateTime.Now) > 0 Then userCookie.isExpiryDateVerified = True
                If userCookie.isExpiryDateVerified = True Then
                    userCookie.isLoggedIn = True
                    header.rpuser = userCookie
                    header.user = user
                    header.isLoggedin = True
                    If user Is Nothing = False Then header.isAdmin = user.isAdmin
                Else
                    cookie.isExpired = True
                    ' An expired session is kept but flagged, and this update stores the flag.
                    db.GetCollection(Of RPCookie)("cookies").Update(cookie)
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns a JSON array string, newest first, for backups named like
    ''' scriptName_yyyyMMdd_HHmmss.bak, with the time shown as "HH:mm:ss dd-MM-yyyy". Names that
    ''' don't split into exactly three parts are left out, which also excludes every file when
    ''' scriptName itself contains an underscore.
    ''' </summary>
    Public Function ScanDirectoryForScriptFiles(ByVal directoryPath As String, ByVal scriptName As String) As String
        Dim responses As New JArray
        ' Get the .bak files for the specified script
        Dim scriptFilesPattern As String = $"{scriptName}_*.bak"
        Dim scriptFiles As List(Of String) = IO.Directory.GetFiles(directoryPath, scriptFilesPattern).ToList()

        ' Sort the files by file creation date (descending)
        scriptFiles.Sort(Function(a, b) ExtractDateFromFileName(b).CompareTo(ExtractDateFromFileName(a)))

        For Each filePath As String In scriptFiles
            Dim fileName As String = IO.Path.GetFileName(filePath)

            ' Separate the filename into script timestamp components
            Dim splitFileName() As String = IO.Path.GetFileNameWithoutExtension(fileName).Split("_")
            Dim scriptDateTime As DateTime
            ' Nothing as the provider means the current culture is used; the format contains only
            ' digits, spaces and no separators.
            If splitFileName.Length = 3 AndAlso DateTime.TryParseExact($"{splitFileName(1)} {splitFileName(2)}", "yyyyMMdd HHmmss", Nothing, Globalization.DateTimeStyles.None, scriptDateTime) Then
                Dim formattedDateTime As String = scriptDateTime.ToString("HH:mm:ss dd-MM-yyyy")
                Dim fileComment As String = ""
                ' Read the file content and extract the comment
                Try
                    Dim doc As New XmlDocument()
                    ' Any failure while loading or searching the XML leaves the comment empty, and
                    ' the file is still listed.
                    doc.Load(filePath)
                    Dim commentNode As XmlNode = doc.SelectSingleNode("//Comment")
                    If Not commentNode Is Nothing Then
                        fileComment = commentNode.InnerText
                    End If
                Catch ex As Exception
                    ' Handle any exceptions while reading the file
                End Try

                Dim responseItem As New JObject(
                    New JProperty("fileName", fileName),
                    New JProperty("script", scriptName),
                    New JProperty("date", formattedDateTime),
                    New JProperty("comment", fileComment)
                )
                responses.Add(responseItem)
            End If
        Next
        Return responses.ToString
    End Function

    ''' <summary>
    ''' Same split and parse as in ScanDirectoryForScriptFiles, so the sort order and the listed
    ''' dates agree.
    ''' </summary>
    Private Function ExtractDateFromFileName(ByVal filePath As String) As Date
        ' Separate the filename into script timestamp components
        Dim splitFileName() As String = IO.Path.GetFileNameWithoutExtension(filePath).Split("_")
        Dim scriptDateTime As DateTime
        If splitFileName.Length = 3 AndAlso DateTime.TryParseExact($"{splitFileName(1)} {splitFileName(2)}", "yyyyMMdd HHmmss", Nothing, Globalization.DateTimeStyles.None, scriptDateTime) Then
            Return scriptDateTime
        Else
            Return DateTime.MinValue ' Return a default value if parsing fails
        End If
    End Function

    ''' <summary>
    ''' The server is stopped first, so the broadcast methods that check IsListening send nothing
    ''' after this point. Detaching from the shared raldaliasocket.ClientConnected event stops it
    ''' from calling into this instance.
    ''' </summary>
    Public Sub [Stop]()
        httpsv.[Stop]()
        cpuBroadcastTimer?.Dispose()
        RemoveHandler raldaliasocket.ClientConnected, AddressOf OnWebClientConnected
    End Sub

    ''' <summary>
    ''' Lines end with a bare LF, not CRLF, and the text is written as UTF-8.
    ''' </summary>
    Public Sub Writeline(ByVal sw As IO.Stream, ByVal str As String)
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(str & vbLf)
        sw.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' The guid is echoed in the rp-guid header, and the empty line written last ends the header
    ''' block so audio bytes can follow.
    ''' </summary>
    Public Sub WriteIcy(ByVal guid As String, ByVal web As HttpListenerResponse)
        Dim sw As IO.Stream
        ' Writes the status line and headers as text into the response body stream. This must run
        ' before anything else is written to the response.
        sw = web.OutputStream
        Writeline(sw, "HTTP/1.1 200 OK")
        Writeline(sw, "Access-Control-Allow-Origin: *")
        Writeline(sw, "Content-Type: audio/mpeg")
        Writeline(sw, "rp-guid: " & guid)
        Writeline(sw, "icy-br: 8")
        Writeline(sw, "ice-audio-info: bitrate=8;samplerate=48000;channels=2")
        Writeline(sw, "icy-description: MP3 8 Kbps")
        Writeline(sw, "icy-genre: CleanStreamService")
        Writeline(sw, "icy-name: CleanStreamService")
        Writeline(sw, "icy-pub: 1")
        Writeline(sw, "icy-url: http://www.vendorsite.example")
        Writeline(sw, "Transfer-Encoding: identity")
        Writeline(sw, "Connection: keep-alive")
        Writeline(sw, "")
    End Sub
    ''' <summary>
    ''' Returns Nothing for a Nothing collection. A cookie name that appears twice makes
    ''' Dictionary.Add throw an ArgumentException.
    ''' </summary>
    Public Function cookieCollectionToList(ByVal cookie As CookieCollection) As Dictionary(Of String, String)
        If Not cookie Is Nothing Then
            Dim rp As New Dictionary(Of String, String)
            For c = 0 To cookie.Count - 1
                rp.Add(cookie(c).Name, cookie(c).Value)
            Next
            Return rp
        Else : Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds one raw header line ending in CRLF. An omitted expiry is the default DateTime, so no
    ''' expires attribute is written; otherwise the time is converted to UTC in RFC 1123 "R" format.
    ''' </summary>
    Public Function SetCookie(ByVal id As String, ByVal value As String, Optional ByVal expiry As DateTime = Nothing) As String
        Dim str As String = ""
        str &= "Set-Cookie: " & id & "=" & value & "; " & If(expiry = Nothing, "", "expires=" & expiry.ToUniversalTime.ToString("R") & "; ") & vbCrLf
        Return str
    End Function

    ''' <summary>
    ''' Loads the embedded index page, replaces the title text with the machine's host name and
    ''' appends a style element chosen by cssTheme to the head. Without a head element, only the
    ''' title change is applied.
    ''' </summary>
    Public Function sendIndexPageLoggedInString(ByVal rpuser As String, ByVal indexfile As String, Optional ByVal adgroup As String = "") As String
        Dim user As csuser = getUserFromCookie(rpuser)

        If user Is Nothing Then
            user = getUserFromCookie(adgroup)
        End If


        Dim doc As New HtmlDocument()

        doc.Load(GetEmbeddedResource(indexfile))

        Dim userGreeting As HtmlNode = doc.DocumentNode.SelectSingleNode("//head/title")

        If Not userGreeting Is Nothing Then
            userGreeting.InnerHtml = System.Net.Dns.GetHostName
        End If

        Dim headNode As HtmlNode = doc.DocumentNode.SelectSingleNode("//head")

        If headNode IsNot Nothing Then
            ' Create a new 'style' element
            Dim styleElement As HtmlNode = doc.CreateElement("style")

            ' Define the CSS you want to add to the page
            Dim customCSS As String = ""


            If cssTheme = bootstrapTheme.dark Then
                'dark
                customCSS = "
                .list-group-item.active {
                    background-color: #375a7f;
                    color: white;
                }
                #topbar {
                    background-color: #343a40;
                }
.error-row {
    background-color: #870a0a;
    color: white; /* Optional: change the text color for better readability */
}

.highlight {
    background-color: #870a0a !important;
}
            "

            Else
                'light
                customCSS = "
                .list-group-item.active {
                    background-color: #007bff;
                    color: white;
                }
                #topbar {
                    background-color: #e5e5e5;
                }
.error-row {
    background-color: #fd7b8f;
    color: white; /* Optional: change the text color for better readability */
}

.highlight {
    background-color: #f2dede !important;
}
            "
            End If


            ' Set the inner HTML of the 'style' element to your custom CSS
            styleElement.InnerHtml = customCSS


            ' Append the style element to the head of the document
            headNode.AppendChild(styleElement)
        End If

        Return doc.DocumentNode.OuterHtml
    End Function

    ''' <summary>
    ''' Loads the embedded login page, puts the error text into the error-message div as raw HTML
    ''' and replaces the login form's whole class value.
    ''' </summary>
    Public Function sendLoginFormError(ByVal sw As System.IO.Stream, ByVal [error] As String)
        Dim doc As New HtmlDocument()
        doc.Load(GetEmbeddedResource(".login.html"))
        doc.DocumentNode.SelectSingleNode("//div[@id='error-message']").InnerHtml = [error]
        doc.DocumentNode.SelectSingleNode("//form[@id='frmLogin']").Attributes("Class").Value = "login-form ahashakeheartache"
        Return doc.DocumentNode.OuterHtml
    End Function

    ''' <summary>
    ''' The Username match is exact and case-sensitive through String.Equals. The first match is
    ''' returned, or Nothing when there is none. EnsureIndex creates the index on the first call and
    ''' has no effect after that.
    ''' </summary>
    Public Function getUserFromCookie(ByVal user As String) As csuser
        Dim col As ILiteCollection(Of csuser) = db.GetCollection(Of csuser)("users")
        col.EnsureIndex(Function(x) x.Username)
        Dim items As IEnumerable(Of csuser) = col.Find(Function(x) x.Username.Equals(user), 0, Integer.MaxValue)
        If items IsNot Nothing And items.Count > 0 Then Return items(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when at least one session was deleted; the username match is case-sensitive.
    ''' </summary>
    Public Function expireSessionfromUsername(ByVal username As String)
        Dim col As ILiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")
        col.EnsureIndex(Function(x) x.Username)
        ' Deletes every session of the username.
        Return col.DeleteMany(Function(x) x.Username.Equals(username)) > 0
    End Function

    ''' <summary>
    ''' Unlike expireSessionfromUsername, this logs the username first, so logger must be assigned.
    ''' </summary>
    Public Function expireSessionfromUser(ByVal user As String)
        logger.Info("Expiring Sessions due to user upate - " & user)
        Dim col As ILiteCollection(Of RPCookie) = db.GetCollection(Of RPCookie)("cookies")
        col.EnsureIndex(Function(x) x.Username)
        ' Deletes every session of this user and returns True. It returns False when there is none.
        Return col.DeleteMany(Function(x) x.Username.Equals(user)) > 0
    End Function


End Class
