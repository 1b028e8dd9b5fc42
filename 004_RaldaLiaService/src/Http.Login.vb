Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Management
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Text
Imports RulesEngine.Models
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports System.DirectoryServices

Partial Public Class Http

    ''' <summary>
    ''' Handles the web login form and the session it starts. processintialGet parses the posted
    ''' name and password, then checks them against the "users" collection, either by the decoded
    ''' stored password or by an LDAP bind to the domain given as DOMAIN\name. When no stored user
    ''' matches, it binds to the domain and accepts the user if one of their groups is named by a
    ''' stored user flagged adGroup. On success it expires that name's open cookies, issues a new
    ''' JSESSIONID cookie, stores a matching RPCookie and returns the logged-in index page. GetFQDN
    ''' widens the short domain for both LDAP paths, getUserFromSessionID maps a session cookie back
    ''' to its user, and the rest builds settings JSON, loads embedded web files and writes plain
    ''' responses.
    ''' </summary>
    Public port As Integer
    Public websocketport As Integer
    Public EmailServerSettings As EmailSettings
    Public EPLicence As Licence
    Public webuiMode As webMode
    Public LoggingEnabled As Boolean

    Public Function processintialGet(data As String, sw As IO.Stream, header As DordaTroHttpListnerResponse, path As String) As String
        Dim ret As String
        Dim adUser As csuser = Nothing
        Dim result As Boolean = False
        Dim m_name As String = ""
        Dim m_password As String = ""
        Dim addomain As String = ""
        Dim sessionid As String
        Dim expirey As Date = Date.Now()
        Dim phash As String = ""
        Dim aduserGroup As String = ""
        ' The expiry is one day from now. The browser cookie gets it only when "remember" is
        ' posted, but the stored RPCookie always records it.
        expirey = expirey.Add(New TimeSpan(1, 0, 0, 0, 0))
        If data.Contains("member_name") And data.Contains("member_password") Then
            ' Name and password are taken by position, so member_name must come first and
            ' member_password second. For example, "member_name=CORP%5Cjo&member_password=a+b"
            ' gives name CORP\jo and password "a b", because only the password turns + into a
            ' space.
            Dim bits As String() = data.Split("&")
            m_name = System.Uri.UnescapeDataString(bits(0).Replace("member_name=", ""))
            If m_name.Contains("\") Then
                addomain = Left(m_name, m_name.IndexOf("\"))
                ' Replace drops the domain text and every backslash, so CORP\jo leaves jo with
                ' addomain CORP.
                m_name = m_name.Replace(addomain, "").Replace("\", "")
            End If
            m_password = System.Uri.UnescapeDataString(bits(1).Replace("member_password=", "").Replace("+", " "))
            Dim col = db.GetCollection(Of csuser)("users")
            col.EnsureIndex(Function(x) x.Username)
            ' The user name is matched case-insensitively, so Jo and jo find the same stored user.
            Dim dbuser = col.Find(Function(x) x.Username.ToLower.Equals(m_name.ToLower), 0, Integer.MaxValue) 'use the index, users has to be property on csproject definition for it to work
            adUser = dbuser(0)

            If dbuser IsNot Nothing And dbuser.Count > 0 Then
                ' A stored user flagged adUser is checked by an LDAP bind only when a domain
                ' prefix was typed. Otherwise the decoded stored password is compared with the
                ' typed one.
                If adUser.adUser = True And addomain <> "" Then
                    Dim resp As String = AuthenticateUser(addomain, adUser.Username, m_password)
                    If resp = "" Then
                        result = True
                    ElseIf resp.Contains("server is not operational") Or resp.Contains("Unknown error") Then
                        logger.Info("Unable to authenticate against AD, reverting to stored password")

                        Dim pass As String = PasswordHash.Decode(adUser.Password)
                        If m_password = pass Then
                            result = True
                        Else
                            logger.Info("User: " & m_name & " Error: " & "Wrong Password")
                            ret = sendLoginFormError(sw, "Unable to Authenticate to AD Server, Please use stored password for this user")
                            Return ret
                        End If
                    Else
                        ret = sendLoginFormError(sw, resp)
                        Return ret
                    End If
                Else
                    Dim pass As String = PasswordHash.Decode(adUser.Password)
                    If m_password = pass Then
                        result = True
                    Else
                        logger.Info("User: " & m_name & " Error: " & "Wrong Password")
                        ret = sendLoginFormError(sw, "Error Wrong Password")
                        Return ret
                    End If
                End If
            Else
                ' With no stored user by that name, the login binds to the domain, and its groups
                ' are compared with stored users flagged adGroup, whose Username holds a group
                ' name.
                Dim res = AuthenticateAdGroup(addomain, m_name, m_password)
                If res.ds IsNot Nothing Then
                    Dim adGroups = GetADGroups(res.ds)

                    col = db.GetCollection(Of csuser)("users")
                    col.EnsureIndex(Function(x) x.Username)
                    Dim dbusers = col.Find(Function(x) x.adGroup = True, 0, Integer.MaxValue) 'use the index, users has to be property on csproject definition for it to work
                    ' The first flagged group, in the collection's order, that the user belongs to
                    ' wins. Its isAdmin and players are copied onto a csuser named after the
                    ' login, and the group name is kept for the cookie.
                    For i = 0 To dbusers.Count - 1
                        Dim groupName As String = dbusers(i).Username
                        If adGroups.Contains(groupName) Then
                            result = True
                            If adUser Is Nothing Then
                                adUser = New csuser
                            End If
                            adUser.isAdmin = dbusers(i).isAdmin
                            adUser.players = dbusers(i).players
                            adUser.Username = m_name
                            aduserGroup = groupName
                            Exit For
                        End If
                    Next
                    If result = False Then
                        logger.Info("User: " & m_name & " Error: " & "User Not Found")
                        ret = sendLoginFormError(sw, "Error No User Found")
                        Return ret
                    End If
                Else
                    ret = sendLoginFormError(sw, res.Error)
                    Return ret
                End If
            End If
        Else
            logger.Info("Error in Form")
            ret = sendLoginFormError(sw, "Error in Form")
            Return ret
        End If
        If result Then

            ' Two random GUIDs are encoded and stored as the cookie's password and selector
            ' hashes. Only the session id goes to the browser.
            phash = Guid.NewGuid.ToString

            Dim selectorhash As String = Guid.NewGuid.ToString

            Dim ph As String = PasswordHash.Encode(phash)
            Dim shash As String = PasswordHash.Encode(selectorhash)

            Dim col = db.GetCollection(Of RPCookie)("cookies")
            col.EnsureIndex(Function(x) x.Username)
            ' Each unexpired cookie stored under this exact name is marked expired before the new
            ' one is inserted, so getTokenBySessionID, which skips expired cookies, no longer
            ' returns the earlier sessions.
            Dim dbusers = col.Find(Function(x) x.Username.Equals(m_name) And x.isExpired = False, 0, Integer.MaxValue)
            If dbusers IsNot Nothing And dbusers.Count > 0 Then
                For i = 0 To dbusers.Count - 1
                    Dim cook = dbusers(i)
                    cook.isExpired = True
                    col.Update(cook)
                Next
            End If

            sessionid = System.Guid.NewGuid.ToString
            Dim cjsession As New WebSocketSharp.Net.Cookie("JSESSIONID", sessionid)
            ' Without "remember" the cookie carries no Expires, so the browser treats it as a
            ' session cookie.
            If data.Contains("remember") Then
                cjsession.Expires = expirey
            End If

            header.httplisenter.AppendCookie(cjsession)

            Dim dbcookie As New RPCookie
            dbcookie.Username = m_name
            dbcookie.PasswordHash = ph
            dbcookie.SelectorHash = shash
            ' The expiry is stored as text, day first with 24-hour time, not as a Date.
            dbcookie.Expirey = expirey.ToString("dd-MM-yyyy HH:mm:ss")
            dbcookie.SessionID = sessionid
            dbcookie.adGroup = aduserGroup
            col.Insert(dbcookie)

            header.rpuser = New CookieUser With {
                        .cookie = dbcookie
                    }

            logger.Info("User logged in: " & m_name)

            ' The new web UI mode serves .index2.html. Every other mode serves .index.html, and
            ' both get the user name and any AD group.
            If webuiMode = webMode.[new] Then
                ret = sendIndexPageLoggedInString(m_name, ".index2.html", dbcookie.adGroup)
            Else
                ret = sendIndexPageLoggedInString(m_name, ".index.html", dbcookie.adGroup)
            End If
        Else
            ret = sendLoginFormError(sw, "Login Failed")
        End If
        Return ret
    End Function

    Function AuthenticateUser(ByVal path As String, ByVal user As String, ByVal pass As String) As String

        Dim domain As String = GetFQDN(path)
        Using adsEntry = New DirectoryEntry("LDAP://" & domain, user, pass, AuthenticationTypes.Secure)

            Try
                Using search = New DirectorySearcher(adsEntry)
                    ' FindOne forces the bind with the given credentials. Success returns an empty
                    ' string, and any failure returns the exception message, which
                    ' processintialGet inspects.
                    Dim result = search.FindOne()
                End Using
                Return ""
            Catch ex As Exception
                ' Failed to authenticate. Most likely it is caused by unknown user id or bad password.
                Return ex.Message
            End Try
        End Using

    End Function

    Public Function GetFQDN(ByVal dm As String) As String
        Dim wmiQuery As String = "SELECT ServiceName,DNSDomainSuffixSearchOrder FROM Win32_NetworkAdapterConfiguration"
        ' Adapters are read through WMI, and the first search suffix that contains dm as a
        ' substring is returned. For example, lab matches lab.local.
        Using sear As ManagementObjectSearcher = New ManagementObjectSearcher(wmiQuery), results As ManagementObjectCollection = sear.Get()
            For Each result As ManagementObject In results
                If result.Properties("DNSDomainSuffixSearchOrder") IsNot Nothing Then
                    Dim response As PropertyData = result.Properties("DNSDomainSuffixSearchOrder")
                    If (Not (response.Value) Is Nothing) Then
                        Console.WriteLine(result("ServiceName"))
                        Dim data = TryCast(response.Value, String())
                        For Each suffix As String In data
                            If suffix.Contains(dm) Then
                                Return suffix
                            End If
                        Next
                    End If
                End If
            Next
        End Using
        Return ""
    End Function

    Function AuthenticateAdGroup(ByVal path As String, ByVal user As String, ByVal pass As String) As adGroupResult
        Dim agr = New adGroupResult
        Try
            Dim domain As String = GetFQDN(path)
            Dim adsEntry = New DirectoryEntry("LDAP://" & domain, user, pass, AuthenticationTypes.Secure)

            adsEntry.AuthenticationType = AuthenticationTypes.Secure
            Dim search = New DirectorySearcher()
            search.SearchRoot = adsEntry
            ' The typed user name is escaped before it goes into the samAccountName filter.
            search.Filter = "(samAccountName=" & EscapeLdapFilterValue(user) & ")"
            search.PropertiesToLoad.Add("displayName")
            Dim Result As SearchResult = search.FindOne()

            ' ds is set only when the account is found. A failed bind is caught, so the exception
            ' message is returned in Error with ds left empty.
            If (Result IsNot Nothing) Then
                agr.ds = search
                agr.Error = "Successful Login"
            End If
        Catch ex As Exception
            ' Failed to authenticate. Most likely it is caused by unknown user id or bad password.
            logger.Error("Ad Authentication Fail - " & ex.Message)
            agr.Error = ex.Message
        End Try
        Return agr
    End Function

    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        ' Backslash is replaced first, so the backslashes added for the other characters are not
        ' escaped again. For example, a*(b becomes a\2a\28b.
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00")
    End Function

    Public Function GetADGroups(ByVal samSearcher As DirectorySearcher) As List(Of String)
        Dim retgroups As New List(Of String)
        ' The search runs again to reach the user's entry. tokenGroups is a computed attribute
        ' that must be loaded with RefreshCache, and it holds the SIDs of the user's groups,
        ' nested ones included.
        Dim dse = samSearcher.FindOne().GetDirectoryEntry()
        dse.RefreshCache(New String() {"tokenGroups"})
        For Each tokenGroup In dse.Properties("tokenGroups")
            Dim sid As New System.Security.Principal.SecurityIdentifier(CType(tokenGroup, Byte()), 0)
            ' Each group SID is looked up under the same search root to get the group's name. SIDs
            ' that find nothing are skipped.
            Dim ds As New DirectorySearcher(samSearcher.SearchRoot, "(objectSid=" + sid.Value + ")")
            ds.PropertiesToLoad.Add("name")
            Dim rs As SearchResult = ds.FindOne
            If (rs IsNot Nothing) Then
                retgroups.Add(rs.Properties("name")(0))
            End If
        Next
        Return retgroups
    End Function

    Public Shared Function getUserFromSessionID(db As LiteDB.LiteDatabase, user As ExtendedCookie) As csuser
        ' The first cookie record with this session id gives a user name, which is matched
        ' exactly, with case, against users. The result is Nothing when there is no cookie, no
        ' record or no user.
        If Not user.cookie("JSESSIONID") Is Nothing Then
            Dim col = db.GetCollection(Of RPCookie)("cookies")
            col.EnsureIndex(Function(x) x.SessionID)
            Dim sessionId As String = user.cookie("JSESSIONID").Value
            Dim dbc = col.Find(Function(x) x.SessionID.Equals(sessionId), 0, Integer.MaxValue) 'use the index, sessionID has to be property on csproject definition for it to work
            If dbc IsNot Nothing And dbc.Count > 0 Then 'we have a valid cookie
                Dim col2 = db.GetCollection(Of csuser)("users")
                col2.EnsureIndex(Function(x) x.Username)
                Dim username As String = dbc.ElementAtOrDefault(0).Username
                Dim dbuser2 = col2.Find(Function(x) x.Username.Equals(username), 0, Integer.MaxValue) 'use the index, users has to be property on csproject definition for it to work
                If dbuser2 IsNot Nothing And dbuser2.Count > 0 Then
                    Return dbuser2(0)
                End If
            End If
        End If
        Return Nothing
    End Function

    Public Shared Sub RestartService(ByVal serviceName As String, ByVal timeoutMilliseconds As Integer)
    End Sub

    Public Shared Function GetEmbeddedResource(ByVal file As String) As IO.Stream
        Try
            ' Web files come from a separately loaded resources assembly. The resource name is the
            ' fixed prefix plus file, so file is expected to start with a dot, as in
            ' ".index.html". A load failure is logged and Nothing is returned.
            Dim resAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load("velranexWebserverResources")

            Return resAssembly.GetManifestResourceStream("velranexWebserverResources.www" & file)
        Catch ex As Exception
            log4net.LogManager.GetLogger(GetType(Http)).Error("Web resources - " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' filepath is an extension without its dot. Only js and css get their own types, and
    ''' everything else is "text".
    ''' </summary>
    Function GetFileType(filepath As String) As String
        If filepath = "js" Then
            Return "text/javascript; charset=UTF-8"
        ElseIf filepath = "css" Then
            Return "text/css"
        Else
            Return "text"
        End If
    End Function

    ''' <summary>
    ''' The result is an array of single-property objects in this order: emailGroups, emailSettings,
    ''' wavein and waveout (both empty here), webSocketPort, and licence. The licence is a JSON
    ''' string nested inside the JSON.
    ''' </summary>
    Private Function buildJsonArray_Encodersettings(guid As String) As String
        Dim MainArray As New Newtonsoft.Json.Linq.JArray
        Dim wavein As New Newtonsoft.Json.Linq.JArray
        Dim waveout As New Newtonsoft.Json.Linq.JArray
        Dim emailGroups As New Newtonsoft.Json.Linq.JArray
        Dim EmailSet As New Newtonsoft.Json.Linq.JArray
        ' The SMTP password is sent as Base64 of its ASCII bytes, so "ab" becomes "YWI=".
        EmailSet.Add(
                    New JObject(
                        New JProperty("auth", EmailServerSettings.Server.auth),
                        New JProperty("audioSend", EmailServerSettings.Server.sendAudio),
                        New JProperty("mailfrom", EmailServerSettings.Server.mailfrom),
                        New JProperty("server", EmailServerSettings.Server.server),
                        New JProperty("serverport", EmailServerSettings.Server.port),
                        New JProperty("user", EmailServerSettings.Server.user),
                        New JProperty("password", System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(EmailServerSettings.Server.pass)))
                    )
                )
        ' Each email group is sent as just its guid and name.
        For i = 0 To EmailServerSettings.emailGroups.Count - 1
            emailGroups.Add(
                    New JObject(
                        New JProperty("ID", EmailServerSettings.emailGroups(i)._guid),
                        New JProperty("Name", EmailServerSettings.emailGroups(i).groupname)
                    )
                )
        Next
        MainArray.Add(New JObject(New JProperty("emailGroups", emailGroups)))
        MainArray.Add(New JObject(New JProperty("emailSettings", EmailSet)))
        MainArray.Add(New JObject(New JProperty("wavein", wavein)))
        MainArray.Add(New JObject(New JProperty("waveout", waveout)))
        MainArray.Add(New JObject(New JProperty("webSocketPort", websocketport)))
        MainArray.Add(New JObject(New JProperty("licence", JsonConvert.SerializeObject(EPLicence.tlli.MyLicense))))

        Return MainArray.ToString
    End Function

    Public Sub writeError(outputStream As IO.StreamWriter, Optional msg As String = "Bad Request")
        ' The message becomes the reason phrase, and the blank line ends the headers with no body
        ' or Content-Length.
        outputStream.WriteLine("HTTP/1.1 400 " & msg)
        outputStream.WriteLine("")
    End Sub

End Class
