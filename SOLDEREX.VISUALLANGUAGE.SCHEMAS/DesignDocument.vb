' Holds a design as one flat observable list in which components and connections sit side by side,
' with each connection referring to its end components and ports by ID strings. Cut and Copy
' gather the selected items, plus the connections touching selected components, and turn them into
' XML through Serializers. Paste rebuilds those items with fresh IDs. Undo and redo keep whole
' snapshots, made by serializing and deserializing the document, and TrackChanges must run before
' an edit so that the pre-edit state is what Undo restores. The query methods walk Items to
' resolve a port and component ID into its connections and the components at their other ends.
Imports System.Windows
Imports System.Windows.Input
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel
Public Class DesignDocument
    Inherits DesignItem

    Public Sub New()
        MyBase.New()

        ' A capacity of 5 is only the initial size, because Stack grows past it, so the undo and
        ' redo depth is not limited here.
        Me.UndoStack = New Stack(Of DesignDocument)(5)
        Me.RedoStack = New Stack(Of DesignDocument)(5)
        Me.Items = New ObservableCollection(Of DesignItem)
    End Sub

    ''' <summary>
    ''' Both stacks are left out of XML, so serializing the document for a snapshot does not carry
    ''' earlier snapshots inside it.
    ''' </summary>
    <XmlIgnore()>
    <System.ComponentModel.Browsable(False)>
    Public Property UndoStack As Stack(Of DesignDocument)
    <XmlIgnore()>
    <System.ComponentModel.Browsable(False)>
    Public Property RedoStack As Stack(Of DesignDocument)
    ''' <summary>
    ''' Items has no XmlIgnore, so it is the content that GetCurrentState snapshots copy and that
    ''' Undo and Redo restore.
    ''' </summary>
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.Browsable(False)>
    Public Property Items As ObservableCollection(Of DesignItem)
    Dim m_Name As String
    <System.ComponentModel.DisplayName("Name")>
    <System.ComponentModel.Category("General")>
    Public Overridable Property Name As String
        Set(value As String)
            Me.m_Name = value
            Me.NotifyChanged("Name")
        End Set
        Get
            Return Me.m_Name
        End Get
    End Property
    Private pDescription As String
    <System.ComponentModel.DisplayName("Description")>
    <System.ComponentModel.Category("General")>
    Public Property Description As String
        Set(value As String)
            pDescription = value
            NotifyChanged("Description")
        End Set
        Get
            Return pDescription
        End Get
    End Property
    Public Event OnBringIntoView(elementID As String)

    ''' <summary>
    ''' A VB event can only be raised from its declaring class, so derived documents call this
    ''' helper to raise OnBringIntoView.
    ''' </summary>
    Protected Sub RaiseBringIntoViewEvent(componentID As String)
        RaiseEvent OnBringIntoView(componentID)
    End Sub
    ''' <summary>
    ''' Exposes the standard WPF clipboard command for binding, and is kept out of XML and the
    ''' property grid.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <XmlIgnore()>
    Public ReadOnly Property CmdCutItem As RoutedUICommand
        Get
            Return ApplicationCommands.Cut
        End Get
    End Property
    <System.ComponentModel.Browsable(False)>
    <XmlIgnore()>
    Public ReadOnly Property CmdCopyItem As RoutedUICommand
        Get
            Return ApplicationCommands.Copy
        End Get
    End Property
    <System.ComponentModel.Browsable(False)>
    <XmlIgnore()>
    Public ReadOnly Property CmdPasteItem As RoutedUICommand
        Get
            Return ApplicationCommands.Paste
        End Get
    End Property
    ''' <summary>
    ''' WithEvents is what lets DeleteItem handle OnCommand through its Handles clause.
    ''' </summary>
    Private WithEvents pCmdDeleteItem As New VCommand
    <System.ComponentModel.Browsable(False)>
    <XmlIgnore()>
    Public ReadOnly Property CmdDeleteItem As VCommand
        Get
            Return pCmdDeleteItem
        End Get
    End Property
    ''' <summary>
    ''' Deletion works on the current selection through Delete and runs only if the user answers
    ''' Yes.
    ''' </summary>
    Protected Overridable Sub DeleteItem(ByVal item As Object) Handles pCmdDeleteItem.OnCommand
        If MessageBox.Show("Are you sure you want to delete ?", "Confirmation", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Me.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Empty hooks for derived documents to fill in.
    ''' </summary>
    Public Overridable Sub [New]()

    End Sub
    Public Overridable Sub Open()

    End Sub
    Public Overridable Sub Save()

    End Sub
    Public Overridable Sub ItemSelected(item As DesignItem)
        ' Only sets the flag and clears no other selection, so earlier selections remain.
        item.IsSelected = True
    End Sub
    ''' <summary>
    ''' Gathers items in the same way as Copy, serializes them, then removes the selection.
    ''' </summary>
    Public Overridable Function Cut() As Object
        Dim items As New List(Of DesignItem)
        For Each item In Me.Items.Where(Function(i) i.IsSelected)
            Dim comp As Component = TryCast(item, Component)
            ' Only items whose exact type is Connection are gathered here. Each connection
            ' attached to the component is written once, before the component itself.
            If comp IsNot Nothing Then
                For Each connection In Me.Items.Where(Function(i) i.GetType.Equals(GetType(Connection)) AndAlso (CType(i, Connection).SourceComponentID.Equals(comp.ID) Or CType(i, Connection).SinkComponentID.Equals(comp.ID))).ToList
                    If Not items.Contains(connection) Then items.Add(connection)
                Next
            End If
            ' This guard stops an item that was already added as a connection of another selected
            ' component from being listed twice.
            If Not items.Contains(item) Then items.Add(item)
        Next
        ' The extra-type list lets the serializer write Connection and Component entries inside a
        ' List(Of DesignItem).
        Dim Xml = Serializers.ObjectToXML(items, GetType(List(Of DesignItem)), {GetType(DesignItem), GetType(Connection), GetType(Component)})
        ' Delete runs after serializing, so the XML holds the items as they were before removal,
        ' and Delete also drops the cut components' non-comment connections.
        Me.Delete()
        Return Xml

    End Function
    ''' <summary>
    ''' For example, selecting component A, which has connection C to an unselected B, yields the
    ''' list [C, A], and C still refers to B's ID.
    ''' </summary>
    Public Overridable Function Copy() As Object

        Dim items As New List(Of DesignItem)
        For Each item In Me.Items.Where(Function(i) i.IsSelected)
            Dim comp As Component = TryCast(item, Component)
            If comp IsNot Nothing Then
                For Each connection In Me.Items.Where(Function(i) i.GetType.Equals(GetType(Connection)) AndAlso (CType(i, Connection).SourceComponentID.Equals(comp.ID) Or CType(i, Connection).SinkComponentID.Equals(comp.ID))).ToList
                    If Not items.Contains(connection) Then items.Add(connection)
                Next
            End If
            If Not items.Contains(item) Then items.Add(item)
        Next
        Return Serializers.ObjectToXML(items, GetType(List(Of DesignItem)), {GetType(DesignItem), GetType(Connection), GetType(Component)})

    End Function
    ''' <summary>
    ''' Each pasted item gets a new GUID ID. Connections in the pasted list that name a pasted
    ''' component's old ID are rewritten to that component's new ID, so links between pasted items
    ''' survive. A connection to a component outside the list keeps the old ID.
    ''' </summary>
    Public Overridable Sub Paste(ByVal clipboardObject As Object, Optional ByVal mousePosition As Point = Nothing)
        Dim items As List(Of DesignItem) = Serializers.XmlToObject(clipboardObject, GetType(List(Of DesignItem)), {GetType(DesignItem), GetType(Connection), GetType(Component)})
        For Each item In items
            Dim newID As String = System.Guid.NewGuid.ToString
            If TypeOf item Is Component Then
                ' The component's old ID is used for matching because item.ID is reassigned only
                ' after both rewrites. For example, old "a" with connection source "a" has its
                ' source changed to the new GUID.
                Dim targets = items.Where(Function(i) i.GetType.Equals(GetType(Connection)) AndAlso CType(i, Connection).SourceComponentID.Equals(item.ID))
                If targets IsNot Nothing Then
                    For Each target In targets
                        CType(target, Connection).SourceComponentID = newID
                    Next
                End If
                Dim sources = items.Where(Function(i) i.GetType.Equals(GetType(Connection)) AndAlso CType(i, Connection).SinkComponentID.Equals(item.ID))
                If sources IsNot Nothing Then
                    For Each source In sources
                        CType(source, Connection).SinkComponentID = newID
                    Next
                End If
            End If
            item.ID = newID
            Me.Items.Add(item)
        Next
    End Sub
    Public Overridable Sub SelectAll()
        ' Every item is selected, connections included.
        For Each item In Me.Items
            item.IsSelected = True
        Next
    End Sub
    Public Overridable Sub Delete()
        Try
            ' ToArray fixes the selection first, so removing from Items inside the loop does not
            ' disturb the enumeration.
            For Each item In Me.Items.Where(Function(i) i.IsSelected).ToArray
                ' IsAssignableFrom also accepts subclasses of Component.
                If GetType(Component).IsAssignableFrom(item.GetType) Then
                    For Each port As Port In CType(item, Component).GetPorts
                        For Each connection As Connection In port.GetAllConnections(Me, item.ID)
                            ' Connections whose runtime type name is AutxCommentConnection are
                            ' kept in Items, and all other connections on the component's ports
                            ' are removed.
                            If connection.GetType.Name <> "AutxCommentConnection" Then
                                Me.Items.Remove(connection)
                            End If
                        Next
                    Next
                End If
                Me.Items.Remove(item)
            Next
        Catch ex As Exception
            ' An exception ends the loop, and items already removed stay removed.
            System.Windows.MessageBox.Show("Unable to delete selected components. " & vbNewLine & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Public Sub ClearUndoRedoHistory()
        Try
            UndoStack.Clear()
            RedoStack.Clear()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The XML round trip yields a separate copy of the document. XmlIgnore members such as the
    ''' stacks, IsSelected and ChangeStatus are not carried over, so snapshot items come back
    ''' unselected. Any failure returns Nothing.
    ''' </summary>
    Public Overridable Function GetCurrentState() As Object

        Try
            Return Serializers.XmlToObject(Serializers.ObjectToXML(Me, GetType(DesignDocument), {GetType(DesignItem), GetType(Connection), GetType(Component)}), GetType(DesignDocument), {GetType(DesignItem), GetType(Connection), GetType(Component)})
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Pushes the state from before an edit and clears redo, because a new edit ends the redo
    ''' history. A failed snapshot is simply not pushed.
    ''' </summary>
    Public Sub TrackChanges()
        Try
            Dim state As DesignDocument = GetCurrentState()
            If state IsNot Nothing Then
                UndoStack.Push(state)
            End If
            RedoStack.Clear()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The current state moves to the redo stack, and Items is refilled from the popped snapshot.
    ''' The collection object is kept, so bindings to it stay attached, and only Items is restored
    ''' while Name and Description keep their present values.
    ''' </summary>
    Public Overridable Sub Undo()
        Try
            ' On an empty undo stack, Pop throws and the catch swallows it, so Items and the redo
            ' stack stay as they are.
            Dim newState As DesignDocument = UndoStack.Pop
            Dim state As DesignDocument = GetCurrentState()
            If state IsNot Nothing Then RedoStack.Push(state)
            Me.Items.Clear()
            For Each item In newState.Items
                Me.Items.Add(item)
            Next
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Mirrors Undo: the current state goes onto the undo stack and Items is refilled from the redo
    ''' snapshot.
    ''' </summary>
    Public Overridable Sub Redo()
        Try
            Dim newState As DesignDocument = RedoStack.Pop
            Dim state As DesignDocument = GetCurrentState()
            If state IsNot Nothing Then UndoStack.Push(state)
            Me.Items.Clear()
            For Each item In newState.Items
                Me.Items.Add(item)
            Next
        Catch ex As Exception

        End Try

    End Sub
    Public Overridable Sub AddConnection(connection As Connection)
        Me.Items.Add(connection)
    End Sub
    Public Overridable Function ChangeSourceConnection(ConnectionID As String, srcComponentID As String, srcPortID As String) As Boolean
        ' The lookup matches any item by ID, and the method returns False when no item has that
        ' ID.
        Dim connection As Connection = Me.Items.Where(Function(i) i.ID = ConnectionID).FirstOrDefault
        If connection IsNot Nothing Then
            connection.SourceComponentID = srcComponentID
            connection.SourcePortID = srcPortID
            Return True
        Else
            Return False
        End If
    End Function
    Public Overridable Function ChangeSinkConnection(ConnectionID As String, sinkComponentID As String, sinkPortID As String) As Boolean
        Dim connection As Connection = Me.Items.Where(Function(i) i.ID = ConnectionID).FirstOrDefault
        If connection IsNot Nothing Then
            connection.SinkComponentID = sinkComponentID
            connection.SinkPortID = sinkPortID
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Creates the component through Type's parameterless constructor, places it at X and Y, and
    ''' adds it to Items.
    ''' </summary>
    Public Overridable Function AddDesignItem(item As Object, Type As Type, X As Integer, Y As Integer, Optional trackChanges As Boolean = True) As Component
        Dim component As Component = Activator.CreateInstance(Type)
        If component IsNot Nothing Then
            component.X = X
            component.Y = Y

            Me.Items.Add(component)
        End If
        Return component
    End Function
    ''' <summary>
    ''' This base version only adds the component at X and Y, and the given connection is left as it
    ''' is.
    ''' </summary>
    Public Overridable Function AddDesignItemOverConnection(item As Object, Type As Type, X As Integer, Y As Integer, Connection As Connection) As Component
        Dim component As Component = Activator.CreateInstance(Type)
        If component IsNot Nothing Then
            component.X = X
            component.Y = Y
            Me.Items.Add(component)
        End If

        Return component
    End Function
    Public Function GetComponentByID(ByVal ID As String) As Component
        ' Returns the first item whose ID matches, or Nothing.
        Return Me.Items.Where(Function(i) i.ID.Equals(ID)).FirstOrDefault
    End Function
    Public Function GetAllConnectionsByPortID(ByVal PortID As String, ByVal ComponentID As String) As List(Of Connection)
        ' Unlike Cut and Copy, this matches Connection and its subclasses. A connection counts
        ' when either of its ends matches both the port ID and the component ID.
        Return Me.Items.Where(Function(i) (i.GetType.Equals(GetType(Connection)) Or i.GetType.IsSubclassOf(GetType(Connection))) AndAlso ((CType(i, Connection).SourcePortID.Equals(PortID) AndAlso CType(i, Connection).SourceComponentID.Equals(ComponentID)) Or (CType(i, Connection).SinkPortID.Equals(PortID) AndAlso CType(i, Connection).SinkComponentID.Equals(ComponentID)))).Select(Function(c) CType(c, Connection)).ToList
    End Function
    Public Function GetConnectionsBySourcePortID(ByVal SourcePortID As String, ByVal ComponentID As String) As List(Of Connection)
        Return Me.Items.Where(Function(i) (i.GetType.Equals(GetType(Connection)) Or i.GetType.IsSubclassOf(GetType(Connection))) AndAlso CType(i, Connection).SourcePortID.Equals(SourcePortID) AndAlso CType(i, Connection).SourceComponentID.Equals(ComponentID)).Select(Function(c) CType(c, Connection)).ToList
    End Function
    Public Function GetConnectionsBySinkPortID(ByVal SinkPortID As String, ByVal ComponentID As String) As List(Of Connection)
        Return Me.Items.Where(Function(i) (i.GetType.Equals(GetType(Connection)) Or i.GetType.IsSubclassOf(GetType(Connection))) AndAlso CType(i, Connection).SinkPortID.Equals(SinkPortID) AndAlso CType(i, Connection).SinkComponentID.Equals(ComponentID)).Select(Function(c) CType(c, Connection)).ToList
    End Function
    ''' <summary>
    ''' Follows connections whose source end is this port on ComponentID and returns their sink
    ''' components, skipping IDs that resolve to nothing. For example, port P on A wired to B and to
    ''' C gives [B, C].
    ''' </summary>
    Public Function GetSinkComponents(ByVal InPort As Port, ByVal ComponentID As String) As List(Of Component)
        Dim SinkComponents As New List(Of Component)
        If InPort IsNot Nothing Then
            Dim connections = GetConnectionsBySourcePortID(InPort.ID, ComponentID)
            For Each connection In connections
                Dim sinkComponent As Component = GetComponentByID(connection.SinkComponentID)
                If sinkComponent IsNot Nothing Then
                    SinkComponents.Add(sinkComponent)
                End If
            Next
        End If
        Return SinkComponents
    End Function
    ''' <summary>
    ''' Follows connections whose sink end is this port on ComponentID and returns their source
    ''' components.
    ''' </summary>
    Public Function GetSourceComponents(ByVal OutPort As Port, ByVal ComponentID As String) As List(Of Component)
        Dim SourceComponents As New List(Of Component)
        If OutPort IsNot Nothing Then
            Dim connections = GetConnectionsBySinkPortID(OutPort.ID, ComponentID)
            For Each connection In connections
                Dim sourceComponent As Component = GetComponentByID(connection.SourceComponentID)
                If sourceComponent IsNot Nothing Then
                    SourceComponents.Add(sourceComponent)
                End If
            Next
        End If
        Return SourceComponents
    End Function
End Class
