''' <summary>
''' Holds, as serializable data, a method name, assembly, object and context identifiers, input
''' parameters, and slots for out parameters, a return parameter and error text.
''' RemoteMethodParamInfo starts with conversion turned off and an empty target type name.
''' </summary>
<Serializable()>
Public Class RemoteMethodInfo

    Public Property PluginFolder As String
    Public Property AssemblyName As String
    Public Property GlobalObjectType As String
    Public Property Context As String
    Public Property RootObjectType As String
    Public Property ObjectId As String
    Public Property RootObjectId As String
    Public Property MethodName As String
    Public Property InputParams As List(Of RemoteMethodParamInfo)
    Public Property OutParams As Object()
    Public Property ReturnParam As RemoteMethodParamInfo
    Public Property [Error] As String
    Public Property OverrideContext As Boolean

End Class

<Serializable()>
Public Class RemoteMethodParamInfo

    Public Sub New()
        ConvertToType = False
        TypeNameToConvert = String.Empty
    End Sub

    Public Property Name As String
    Public Property Type As String
    Public Property Value As Object

    Public Property ConvertToType As Boolean
    Public Property TypeNameToConvert As String


End Class
