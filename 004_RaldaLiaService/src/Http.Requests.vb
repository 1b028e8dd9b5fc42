Partial Public Class Http

    ''' <summary>
    ''' The web server's GET and POST. A POST is the login form. A GET without a logged-in session
    ''' gets the login page; with one, "/" is the index page (index2 in the new web mode),
    ''' /settings, /logs and /licence are their JSON, and any other path is the page of that name in
    ''' the resources (/x.html is ".x.html").
    ''' </summary>
    Private Sub OnHttpRequest(sender As Object, e As WebSocketSharp.Server.HttpRequestEventArgs)
        Dim res As WebSocketSharp.Net.HttpListenerResponse = e.Response
        Dim path As String = e.Request.Url.AbsolutePath
        Dim contentType As String = GetFileType(IO.Path.GetExtension(path).TrimStart("."c))
        Dim body As String = Nothing
        Dim page As IO.Stream = Nothing
        Try
            If e.Request.HttpMethod = "POST" Then
                ' The request stream stays open: closing it would end the kept-alive connection.
                Dim form = New IO.StreamReader(e.Request.InputStream, e.Request.ContentEncoding).ReadToEnd()
                body = processintialGet(form, res.OutputStream, New DordaTroHttpListnerResponse(res), path)
            Else
                Dim ext As New ExtendedCookie With {.cookie = e.Request.Cookies}
                If Not readCookies(ext) OrElse Not checkIsLoggedIn(ext) Then
                    page = GetEmbeddedResource(".login.html")
                Else
                    Select Case path
                        Case "/"
                            body = sendIndexPageLoggedInString(ext.rpuser.cookie.Username, If(webuiMode = webMode.[new], ".index2.html", ".index.html"), ext.rpuser.cookie.adGroup)
                        Case "/settings"
                            body = buildJsonArray_settings(ext)
                            contentType = "application/json"
                        Case "/logs"
                            body = buildJsonArray_Logs()
                            contentType = "application/json"
                        Case "/licence"
                            body = buildJsonArray_licence()
                            contentType = "application/json"
                        Case Else
                            page = GetEmbeddedResource(path.Replace("/", "."))
                            If page Is Nothing Then res.StatusCode = 404
                    End Select
                End If
            End If
            If page IsNot Nothing Then
                res.ContentType = contentType
                WebSocketSharp.Ext.WriteContent(res, ReadAllBytes(page))
            ElseIf body IsNot Nothing Then
                res.ContentType = contentType
                WebSocketSharp.Ext.WriteContent(res, System.Text.Encoding.UTF8.GetBytes(body))
            ElseIf res.StatusCode = 200 Then
                res.StatusCode = 500
            End If
        Catch ex As Exception
            logger.Error("Web request " & path & " - " & ex.ToString)
            res.StatusCode = 500
        Finally
            page?.Dispose()
        End Try
    End Sub

End Class
