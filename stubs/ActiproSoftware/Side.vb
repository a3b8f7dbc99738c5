' Plain stand-in for the commercial docking library (not served by any registry here): only the Side
' enum that 004's ToolWindowViewModel names for a tool window's default dock side.
Namespace Windows.Controls
    Public Enum Side
        Left
        Top
        Right
        Bottom
    End Enum
End Namespace
