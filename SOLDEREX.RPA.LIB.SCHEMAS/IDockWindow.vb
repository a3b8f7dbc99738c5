''' <summary>
''' Interface for docking window (up/down)
''' </summary>
Public Interface IDockWindow
    Property ID As String
    Property Name As String
    Property IsOpen As Boolean
    Property IsActive As Boolean
    Property IsSelected As Boolean
    ''' <summary>
    ''' Both contents are read-only and reach their data only through IViewContent.Context.
    ''' </summary>
    ReadOnly Property DesignTabContent As IViewContent
    ReadOnly Property ToolboxContent As IViewContent
    ''' <summary>
    ''' A read-only property: callers cannot replace the list itself.
    ''' </summary>
    ReadOnly Property ToolWindows As IList(Of ToolWindowViewModel)
    Sub Close()
    Sub Open()
End Interface
