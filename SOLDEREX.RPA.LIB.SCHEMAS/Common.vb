' Holds a shared map from executable file names to short display names, plus two helpers that move
' objects to and from XML files with XmlSerializer. XMLFileToObject reads a file into an object of
' the given type, and ObjectToXMLFile writes one back. Both accept extra types so the serializer
' can handle derived or polymorphic members, and the same type list should be passed on both sides
' for a round trip to succeed.
Imports System.IO
Imports System.Xml

Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows

Public Class Common
    ''' <summary>
    ''' The shared constructor fills this before Common is first used. Keys are upper-case
    ''' executable names, and the dictionary uses the default case-sensitive comparer, so lookups
    ''' must use the same case.
    ''' </summary>
    Shared Property UserFriendlyName As Dictionary(Of String, String) = Nothing


    Shared Sub New()
        UserFriendlyName = New Dictionary(Of String, String)
        UserFriendlyName.Add("SOLDEREX.RPA.HOST.EXE", "StudioHost")
        UserFriendlyName.Add("SOLDEREX.RPASTUDIO.EXE", "Studio")
        UserFriendlyName.Add("SOLDEREX.RPA.ROBOT.HOST.EXE", "UnattendedHost")
        UserFriendlyName.Add("SOLDEREX.RPA.ROBOT.CONNECTOR.EXE", "UnattendedConnector")
        UserFriendlyName.Add("SOLDEREX.RPA.ROBOT.SERVICE.EXE", "UnattendedService")
        UserFriendlyName.Add("SOLDEREX.RDA.HOST.EXE", "AttendedHost")
        UserFriendlyName.Add("SOLDEREX.RDA.ROBOT.EXE", "Attended")
        UserFriendlyName.Add("SOLDEREX.RPA.ROBOT.EXE", "Runtime")

    End Sub
    ''' <summary>
    ''' Returns Nothing when the file does not exist, so callers must test for Nothing rather than
    ''' catch a missing-file error. Malformed XML or a type mismatch still throws from Load or
    ''' Deserialize.
    ''' </summary>
    Public Shared Function XMLFileToObject(XmlFilePath As String, DataType As Type, ParamArray eXtraTypes() As Type) As Object
        Dim Result As Object = Nothing
        If My.Computer.FileSystem.FileExists(XmlFilePath) Then
            Dim oXMLDoc As New System.Xml.XmlDocument
            oXMLDoc.Load(XmlFilePath)
            ' The document is loaded first and its InnerXml re-read as text, so the serializer
            ' sees only the markup that XmlDocument parsed.
            Dim reader As New IO.StringReader(oXMLDoc.InnerXml)
            Dim Serializer As New System.Xml.Serialization.XmlSerializer(DataType, eXtraTypes)
            Result = Serializer.Deserialize(reader)
            reader.Close()
        End If
        Return Result
    End Function
    Public Shared Function ObjectToXMLFile(Data As Object, DataType As Type, XmlFilePath As String, ParamArray eXtraTypes() As Type) As Boolean

        Dim xmlDoc As New XmlDocument
        Dim xmlSerializer As New XmlSerializer(DataType, eXtraTypes)

        'Create a MemoryStream here, because using that, you don't need to create xml file first and 
        'then read all text from the xml file. This feature gives a better performance.
        Using xmlStream = New MemoryStream
            ' Rewinding to position 0 is required, otherwise Load would start reading at the end
            ' of the stream and find no content.
            xmlSerializer.Serialize(xmlStream, Data)
            xmlStream.Position = 0
            xmlDoc.Load(xmlStream)
            ' Create comment node
            Dim rootElement As XmlElement = xmlDoc.DocumentElement
            ' The same fixed comment is placed before the root element on every save, whatever
            ' DataType is, and Save overwrites any existing file at XmlFilePath.
            Dim newComment As XmlComment = xmlDoc.CreateComment("Available Log Modes - Error,Exception,Warning,Info,Verbose")
            xmlDoc.InsertBefore(newComment, rootElement)
            xmlDoc.Save(XmlFilePath)
        End Using


        ' True is returned whenever no exception escapes; failures show up as exceptions, never as
        ' False.
        Return True

    End Function
End Class
