''' <summary>
''' Base of the view models of docked panes; a pane is a document unless a subclass makes it a tool.
''' </summary>
Public MustInherit Class DockingItemViewModelBase

    Public Overridable ReadOnly Property IsTool As Boolean
        Get
            Return False
        End Get
    End Property

End Class
