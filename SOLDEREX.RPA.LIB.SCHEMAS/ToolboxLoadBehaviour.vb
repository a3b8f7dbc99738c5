''' <summary>
''' Names the toolbox image of an AutxObject class, as a path inside the class's assembly.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class ToolboxLoadBehaviour
    Inherits Attribute

    Public Property Image As String
End Class
