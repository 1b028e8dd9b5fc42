Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Shared methods hold all the logic, and the instance methods at the end only forward to them, so
''' callers can use either the type or an instance.
''' </summary>
Public Class XMLSerializeHelper

    ''' <summary>
    ''' Serializes passed object to XML string.
    ''' </summary>
    ''' <param name="ObjectToSerialize">Object to serialize.</param>
    Public Shared Function XMLSerialize(Of T)(ObjectToSerialize As T) As String
        Dim _memoryStream As MemoryStream = New MemoryStream()
        Dim _xmlSerializer As XmlSerializer = New XmlSerializer(GetType(T))

        _xmlSerializer.Serialize(_memoryStream, ObjectToSerialize)
        ' The serializer writes UTF-8 bytes, so decoding with UTF8 yields text that matches the
        ' XML declaration it emits.
        Dim _xmlContent As String = System.Text.Encoding.UTF8.GetString(_memoryStream.ToArray())
        _memoryStream.Close()

        Return _xmlContent
    End Function

    ''' <summary>
    ''' Deserializes passed XML string to an object instance.
    ''' </summary>
    ''' <param name="XMLStringToDeserialize">XML string to deserialize.</param>
    Public Shared Function XMLDeserialize(Of T)(XMLStringToDeserialize As String) As T
        Try

            Dim _xmlSerializer As XmlSerializer = New XmlSerializer(GetType(T))
            ' The string is encoded back to UTF-8 so the serializer reads the same bytes that
            ' XMLSerialize produces.
            Dim _memoryStream As MemoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(XMLStringToDeserialize))
            Dim _deSerializedObject As T = _xmlSerializer.Deserialize(_memoryStream)

            Return _deSerializedObject
        Catch ex As Exception


            ' Any failure, such as malformed XML or a Nothing input, returns Nothing; for a value
            ' type T this is its default, e.g. 0 for Integer.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the shared XMLSerialize with the same T.
    ''' </summary>
    Public Function iXMLSerialize(Of T)(ObjectToSerialize As T) As String
        Return XMLSerialize(Of T)(ObjectToSerialize)
    End Function

    Public Function iXMLDeserialize(Of T)(XMLStringToDeserialize As String) As T
        Return XMLDeserialize(Of T)(XMLStringToDeserialize)
    End Function


End Class
