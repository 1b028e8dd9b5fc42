''' <summary>
''' Replaces folder tags in a licence file path with this machine's folders: %APPDATA%,
''' %LOCALAPPDATA%, %PROGRAMDATA%, %MYDOCUMENTS% and %APPDIR% (the application's folder); other
''' environment variables in %NAME% form are expanded too.
''' </summary>
Public Class TagToPathConvertor

    Public Shared Function ReplacePathTags(Path As String) As String
        Dim tags As New Dictionary(Of String, String) From {
            {"%APPDATA%", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)},
            {"%LOCALAPPDATA%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)},
            {"%PROGRAMDATA%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)},
            {"%MYDOCUMENTS%", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)},
            {"%APPDIR%", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)}}
        For Each tag As KeyValuePair(Of String, String) In tags
            Path = Path.Replace(tag.Key, tag.Value)
        Next
        Return Environment.ExpandEnvironmentVariables(Path)
    End Function

End Class
