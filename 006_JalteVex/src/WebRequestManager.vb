Imports System.Net

Public Class WebRequestManager

    ''' <summary>
    ''' POSTs form data to the URL and returns the answer; on failure, ErrorPrefix followed by the
    ''' error's message.
    ''' </summary>
    Public Shared Function MakeRequest(URL As String, PostData As String, ErrorPrefix As String) As String
        Try
            Using client As New WebClient
                client.Encoding = System.Text.Encoding.UTF8
                client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                Return client.UploadString(URL, "POST", PostData)
            End Using
        Catch ex As Exception
            Return ErrorPrefix & ex.Message
        End Try
    End Function

End Class
