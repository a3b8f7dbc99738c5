''' <summary>
''' Derived panes always act as tool windows and must supply the side they dock to by default.
''' </summary>
Public MustInherit Class ToolWindowViewModel
    Inherits DockingItemViewModelBase

    ''' Gets a value determining whether this pane  supports being both docked and floating (or if it must be either)
    Public Overrides ReadOnly Property IsTool As Boolean
        Get
            ' Make this a tool window view model
            Return True
        End Get
    End Property

    ''' Gets the default dock side for this tool
    Public MustOverride ReadOnly Property DefaultDockSide As ActiproSoftware.Windows.Controls.Side
End Class
