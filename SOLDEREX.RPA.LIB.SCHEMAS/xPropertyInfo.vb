''' <summary>
''' Serializable property record: name, type descriptor, and value stored as text.
''' </summary>
<Serializable()>
Public Class xPropertyInfo

    Public Property Name As String
    Public Property Type As xTypeInfo
    Public Property Value As String

End Class
