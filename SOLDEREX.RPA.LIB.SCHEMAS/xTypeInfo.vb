' Describes a .NET type by name, full name and assembly for display and XML, and keeps a shared
' list of supported types. Each property setter stores its value and then raises NotifyChanged
' with the property's name. The shared constructor runs before the first use of any shared member.
' It fills SupportedTypes with twelve types through TypeExtensions.ToXType and gives several of
' them display names such as Integer, Float and Table.
Imports System.ComponentModel
Imports System.Xml.Serialization

<Serializable>
Public Class xTypeInfo
    Inherits DefaultBaseClass

    ''' <summary>
    ''' The inherited ID is hidden from property grids and not written to XML.
    ''' </summary>
    <Browsable(False)>
    <XmlIgnore>
    Public Overrides Property ID As String

    ''' <summary>
    ''' ReadOnly(True) only stops editing in a property grid; code can still set the value, as the
    ''' shared constructor does for Name.
    ''' </summary>
    <Category("General"), [ReadOnly](True)>
    Public Property Name As String
        Set(value As String)
            pName = value
            NotifyChanged("Name")
        End Set
        Get
            Return pName
        End Get
    End Property

    <Category("General"), [ReadOnly](True)>
    Public Property FullName As String
        Set(value As String)
            pFullName = value
            NotifyChanged("FullName")
        End Set
        Get
            Return pFullName
        End Get
    End Property

    <Category("General"), [ReadOnly](True)>
    Public Property Assembly As String
        Set(value As String)
            pAssembly = value
            NotifyChanged("Assembly")
        End Set
        Get
            Return pAssembly
        End Get
    End Property


    Private pName As String
    Private pFullName As String
    Private pAssembly As String


    ''' <summary>
    ''' Lists and combo boxes therefore show the display name, for example "Float" for Single.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

    Public Shared TypesCache As Dictionary(Of String, Type) = New Dictionary(Of String, Type)

    Public Shared Property SupportedTypes As List(Of xTypeInfo) = New List(Of xTypeInfo)

    Shared Sub New()
        ' SupportedTypes keeps the order of these Add calls. Object, String, Boolean and DateTime
        ' keep the name ToXType gives them.
        SupportedTypes.Add(TypeExtensions.ToXType(GetType(Object)))
        SupportedTypes.Add(TypeExtensions.ToXType(GetType(String)))
        Dim intType As xTypeInfo = TypeExtensions.ToXType(GetType(Integer))
        ' Only Name changes here, which raises NotifyChanged; whatever ToXType put into FullName
        ' and Assembly stays as it is.
        intType.Name = "Integer"
        SupportedTypes.Add(intType)
        Dim longType As xTypeInfo = TypeExtensions.ToXType(GetType(Long))
        longType.Name = "Long"
        SupportedTypes.Add(longType)
        SupportedTypes.Add(TypeExtensions.ToXType(GetType(Boolean)))
        Dim floatType As xTypeInfo = TypeExtensions.ToXType(GetType(Single))
        floatType.Name = "Float"
        SupportedTypes.Add(floatType)
        Dim doubleType As xTypeInfo = TypeExtensions.ToXType(GetType(Double))
        doubleType.Name = "Double"
        SupportedTypes.Add(doubleType)
        SupportedTypes.Add(TypeExtensions.ToXType(GetType(DateTime)))
        Dim imageType As xTypeInfo = TypeExtensions.ToXType(GetType(System.Drawing.Bitmap))
        imageType.Name = "Image"
        SupportedTypes.Add(imageType)
        Dim listType As xTypeInfo = TypeExtensions.ToXType(GetType(ArrayList))
        listType.Name = "List"
        SupportedTypes.Add(listType)
        Dim tableType As xTypeInfo = TypeExtensions.ToXType(GetType(DataTable))
        tableType.Name = "Table"
        SupportedTypes.Add(tableType)
        Dim secureStringType As xTypeInfo = TypeExtensions.ToXType(GetType(System.Security.SecureString))
        secureStringType.Name = "Secure String"
        SupportedTypes.Add(secureStringType)
    End Sub
    End Class
