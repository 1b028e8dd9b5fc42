Imports LuaEngine

Public Module Helpers

    ''' <summary>
    ''' The stored cookie of a session that has not been marked expired, or Nothing.
    ''' </summary>
    Public Function getTokenBySessionID(db As LiteDB.LiteDatabase, sessionId As String) As RPCookie
        Dim col = db.GetCollection(Of RPCookie)("cookies")
        col.EnsureIndex(Function(x) x.SessionID)
        Return col.Find(Function(x) x.SessionID.Equals(sessionId) And x.isExpired = False, 0, Integer.MaxValue).FirstOrDefault
    End Function

    ''' <summary>
    ''' Whether user (any case) is in the "users" collection with pass as its stored password, the
    ''' check the web login makes of a user's stored password.
    ''' </summary>
    Public Function IsStoredUserPassword(db As LiteDB.LiteDatabase, user As String, pass As String) As Boolean
        Dim name As String = user.ToLower
        Dim found = db.GetCollection(Of csuser)("users").Find(Function(x) x.Username.ToLower.Equals(name), 0, Integer.MaxValue).FirstOrDefault
        Return found IsNot Nothing AndAlso PasswordHash.Decode(found.Password) = pass
    End Function

    ''' <summary>
    ''' The lines of the log file the service is writing now (empty when it logs to no file).
    ''' </summary>
    Public Function GetLogs() As List(Of String)
        Dim lines As New List(Of String)
        Dim appender = log4net.LogManager.GetAllRepositories.SelectMany(Function(r) r.GetAppenders).OfType(Of log4net.Appender.FileAppender).FirstOrDefault
        If appender Is Nothing OrElse Not IO.File.Exists(appender.File) Then Return lines
        Using reader As New IO.StreamReader(New IO.FileStream(appender.File, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete))
            Do While Not reader.EndOfStream
                lines.Add(reader.ReadLine)
            Loop
        End Using
        Return lines
    End Function

    Public Function GetPathfinderSyncGroupSummary(groups As List(Of PathfinderSyncGroup)) As PathfinderSyncGroupSummary
        Return New PathfinderSyncGroupSummary With {
            .TotalGroups = groups.Count,
            .TotalProperties = groups.Sum(Function(g) g.Properties.Count),
            .EnabledAndInSync = groups.Where(Function(g) g.Enabled AndAlso g.InSync).Count,
            .EnabledNotInSync = groups.Where(Function(g) g.Enabled AndAlso Not g.InSync).Count}
    End Function

    ''' <summary>
    ''' The value after KEY= in a SET command, or "-1" when the command gives none.
    ''' </summary>
    Public Function GetSetState(message As String, key As String) As String
        Dim index As Integer = message.IndexOf(key & "=")
        If index = -1 Then Return "-1"
        Dim value As String = message.Substring(index + key.Length + 1).Trim()
        Return If(value = "", "-1", value)
    End Function

    ''' <summary>
    ''' Quotes a value holding a space or a comma, as a Pathfinder set needs.
    ''' </summary>
    Public Function CheckForQuotes(value As String) As String
        If value.Contains(" ") OrElse value.Contains(",") Then Return """" & value & """"
        Return value
    End Function

End Module
