Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' XML and JSON conversions. One source file, compiled into the design documents (clipboard and undo
''' snapshots) and into the plugin install library (plugin configuration files), each in its own namespace.
''' </summary>
Public Class Serializers
    Public Shared Function ObjectToXML(obj As Object, type As Type, Optional extraTypes As Type() = Nothing) As String
        Using writer As New StringWriter()
            Call New XmlSerializer(type, If(extraTypes, Type.EmptyTypes)).Serialize(writer, obj)
            Return writer.ToString()
        End Using
    End Function

    Public Shared Function XmlToObject(xml As String, type As Type, Optional extraTypes As Type() = Nothing) As Object
        Using reader As New StringReader(xml)
            Return New XmlSerializer(type, If(extraTypes, Type.EmptyTypes)).Deserialize(reader)
        End Using
    End Function

    ''' <summary>
    ''' The UTF-8 text of a token that holds Base64.
    ''' </summary>
    Public Shared Function Base64ToString(base64 As JToken) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(CType(base64, String)))
    End Function

    ''' <summary>
    ''' Writes the object as JSON, creating the file's folder when missing.
    ''' </summary>
    Public Shared Sub ObjectToJsonFile(obj As Object, path As String)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        File.WriteAllText(path, JsonConvert.SerializeObject(obj, Formatting.Indented))
    End Sub

    Public Shared Function JSONFileToObject(Of T)(path As String) As T
        Return JsonConvert.DeserializeObject(Of T)(File.ReadAllText(path))
    End Function
End Class
