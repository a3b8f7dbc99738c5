Imports System.Collections.ObjectModel
Imports System.Windows.Controls

''' <summary>
''' An item of the toolbox tree: ParentToolboxItem points up and Descendants holds the children.
''' </summary>
Public Interface IToolboxItem
    Property Name As String
    Property Type As xTypeInfo
    Property Value As Object
    Property MenuItems As ObservableCollection(Of MenuItem)
    Property AllowDrop As Boolean
    Property AllowDrag As Boolean
    Property AllowedDropItemTypes As Type()
    Event OnDrop(obj As IToolboxItem)
    Property IsMatch As Boolean
    Property IsExpanded As Boolean
    ReadOnly Property IsLeaf As Boolean
    Property Descendants As ObservableCollection(Of IToolboxItem)
    Sub ApplyCriteria(criteria As String, ancestors As Stack(Of IToolboxItem))
    Property ParentToolboxItem As IToolboxItem
    Function GetId() As String
End Interface

''' <summary>
''' Walks the toolbox tree: up through ParentToolboxItem, down through Descendants.
''' </summary>
Public Module IToolBoxItemUtilities

    ''' <summary>
    ''' True when the item sits, at any depth, under the folder named "Global Objects".
    ''' </summary>
    Public Function IsGlobalFolderItem(item As IToolboxItem) As Boolean
        Return GetParentByName(item, "Global Objects") IsNot Nothing
    End Function

    ''' <summary>
    ''' The nearest ancestor with that name, or Nothing.
    ''' </summary>
    Public Function GetParentByName(item As IToolboxItem, name As String) As IToolboxItem
        Dim parent = item?.ParentToolboxItem
        While parent IsNot Nothing AndAlso parent.Name <> name
            parent = parent.ParentToolboxItem
        End While
        Return parent
    End Function

    ''' <summary>
    ''' The nearest ancestor of that type (or derived from it), or Nothing.
    ''' </summary>
    Public Function GetParentOfType(item As IToolboxItem, type As Type) As IToolboxItem
        Dim parent = item?.ParentToolboxItem
        While parent IsNot Nothing AndAlso Not type.IsInstanceOfType(parent)
            parent = parent.ParentToolboxItem
        End While
        Return parent
    End Function

    ''' <summary>
    ''' Every item below root, at any depth, of that type (or derived from it), depth-first.
    ''' </summary>
    Public Function GetAllDescendantsOfType(root As IToolboxItem, type As Type) As List(Of IToolboxItem)
        Dim found As New List(Of IToolboxItem)
        For Each descendant In root.Descendants
            If type.IsInstanceOfType(descendant) Then found.Add(descendant)
            found.AddRange(GetAllDescendantsOfType(descendant, type))
        Next
        Return found
    End Function

End Module
