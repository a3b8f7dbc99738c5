' Connection links a source port on one component to a sink port on another. It stores the IDs of
' the components and ports rather than object references, and Component's shared lookups resolve
' those IDs against the document's items. IsDragOver is transient drag feedback that is kept out
' of XML serialization and cleared by OnDrop.
Imports System.Windows

<Serializable>
Public Class Connection
    Inherits DesignItem
    Public Sub New()
        MyBase.New
    End Sub
    ''' <summary>
    ''' These IDs are compared with String.Equals in Component's lookups, so they must match the
    ''' referenced component and port IDs exactly, including case.
    ''' </summary>
    Private pSourceComponentID As String
    <System.ComponentModel.Browsable(False)>
    Public Property SourceComponentID As String
        Get
            Return pSourceComponentID
        End Get
        Set(value As String)
            pSourceComponentID = value
            NotifyChanged({"SourceComponentID"})
        End Set
    End Property
    Private pSourcePortID As String
    <System.ComponentModel.Browsable(False)>
    Public Property SourcePortID As String
        Get
            Return pSourcePortID
        End Get
        Set(value As String)
            pSourcePortID = value
            NotifyChanged({"SourcePortID"})
        End Set
    End Property
    Private pSinkComponentID As String
    <System.ComponentModel.Browsable(False)>
    Public Property SinkComponentID As String
        Get
            Return pSinkComponentID
        End Get
        Set(value As String)
            pSinkComponentID = value
            NotifyChanged({"SinkComponentID"})
        End Set
    End Property
    Private pSinkPortID As String
    <System.ComponentModel.Browsable(False)>
    Public Property SinkPortID As String
        Get
            Return pSinkPortID
        End Get
        Set(value As String)
            pSinkPortID = value
            NotifyChanged({"SinkPortID"})
        End Set
    End Property
    Private pIsDragOver As Boolean
    ''' <summary>
    ''' XmlIgnore keeps the drag-hover state out of saved XML, so a reloaded connection starts with
    ''' IsDragOver False.
    ''' </summary>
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

    Public Overridable Sub OnDrop(ByVal args As DragEventArgs)
        ' Setting the flag raises NotifyChanged, so any view bound to IsDragOver drops its hover
        ' state when a drop ends.
        Me.IsDragOver = False
    End Sub

End Class
