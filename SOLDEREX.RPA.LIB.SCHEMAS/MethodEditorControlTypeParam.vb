''' <summary>
''' A control-out port of a method node: a name, no type.
''' </summary>
Public Class MethodEditorControlTypeParam
    Inherits DefaultBaseClass

    Public Property Name As String
End Class
