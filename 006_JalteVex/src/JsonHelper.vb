Imports Newtonsoft.Json

Public Class JsonHelper

    ''' <summary>
    ''' Deserializes passed JSON string to an object instance.
    ''' </summary>
    Public Shared Function JsonDeserialize(Of T)(JsonString As String) As T
        Return JsonConvert.DeserializeObject(Of T)(JsonString)
    End Function

End Class
