''' <summary>
''' A static port of a method node.
''' </summary>
Public Class MethodEditorStaticTypeParam
    Inherits DefaultBaseClass
End Class
