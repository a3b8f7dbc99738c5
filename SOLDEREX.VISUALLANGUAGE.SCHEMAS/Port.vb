' Port is a design item that connections attach to by its ID. Its query methods delegate to
' DesignDocument and pass the port's own ID together with a component ID supplied by the caller.
' IsDragOver is unsaved hover state, and OnDrop and OnMouseDoubleClick are empty hooks that
' subclasses can override.
Imports System.Windows

<Serializable>
Public Class Port
    Inherits DesignItem
    Public Sub New()
        MyBase.New
    End Sub
    Private pIsDragOver As Boolean
    <System.ComponentModel.Browsable(False)>
    <System.Xml.Serialization.XmlIgnore>
    Property IsDragOver As Boolean
        Get
            Return pIsDragOver
        End Get
        Set(ByVal value As Boolean)
            pIsDragOver = value
            Me.NotifyChanged({"IsDragOver"})
        End Set
    End Property
    Public ReadOnly Property Type As System.Type
        Get
            ' GetType gives the runtime type, so a subclass instance reports its own concrete
            ' type, not Port.
            Return Me.GetType
        End Get
    End Property
    Public Function HasConnection(ByVal doc As DesignDocument, ByVal ComponentId As String) As Boolean
        ' This is True when the document returns at least one connection for this port's ID paired
        ' with the given component ID.
        Return doc.GetAllConnectionsByPortID(Me.ID, ComponentId).Count > 0
    End Function
    Public Function GetAllSinkComponents(ByVal doc As DesignDocument, ByVal ComponentId As String) As List(Of Component)
        Return doc.GetSinkComponents(Me, ComponentId)
    End Function
    Public Function GetAllSourceComponents(ByVal doc As DesignDocument, ByVal ComponentId As String) As List(Of Component)
        Return doc.GetSourceComponents(Me, ComponentId)
    End Function
    Public Function GetAllConnections(ByVal doc As DesignDocument, ByVal ComponentId As String) As List(Of Connection)
        Return doc.GetAllConnectionsByPortID(Me.ID, ComponentId)
    End Function

    Public Overridable Sub OnDrop(ByVal args As DragEventArgs)

    End Sub
    Public Overridable Sub OnMouseDoubleClick(e As Input.MouseButtonEventArgs)

    End Sub
End Class
