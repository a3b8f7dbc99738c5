' Pushes the collection's Parent onto its items through reflection: inserted, replaced and moved
' items get it, and reassigning Parent updates all current items. Only items with a public
' property named "Parent" are touched; others are stored as they are. Parent itself is skipped by
' XML serialization.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Windows.Threading
Imports System.Xml.Serialization

Public Class ParentedObservableCollection(Of T) : Inherits ObservableCollection(Of T)

#Region "Parents"

    Private _Parent As Object = Nothing
    <XmlIgnore>
    Public Property Parent As Object
        Get
            Return _Parent
        End Get
        Set(value As Object)
            ' Re-walks the existing items, so those added while Parent was still Nothing get the
            ' new value too.
            _Parent = value
            For Each item As T In Me.Items
                Me.UpdateParent(item)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Assigns before the base insert, so CollectionChanged listeners already see the item's Parent
    ''' set. A Parent property without a setter, or of an incompatible type, makes SetValue throw
    ''' and the item is not added.
    ''' </summary>
    Protected Overrides Sub InsertItem(index As Integer, item As T)
        If (Not IsNothing(item)) Then
            Dim parentProperty = item.GetType.GetProperty("Parent")
            If Not (IsNothing(parentProperty)) Then
                parentProperty.SetValue(item, Me.Parent)
            End If
        End If
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' Moves list the moved item in NewItems, so they are reparented here. For adds and
    ''' replacements this repeats the earlier assignment before the event is raised.
    ''' </summary>
    Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
        If Not (e.NewItems Is Nothing) Then
            For Each item As Object In e.NewItems
                UpdateParent(item)
            Next
        End If
        MyBase.OnCollectionChanged(e)
    End Sub
    Private Sub UpdateParent(item As Object)
        If IsNothing(item) Then Return
        Dim parentProperty = item.GetType.GetProperty("Parent")
        If Not (IsNothing(parentProperty)) Then
            parentProperty.SetValue(item, Me.Parent)
        End If
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As T)
        If (Not IsNothing(item)) Then
            Dim parentProperty = item.GetType.GetProperty("Parent")
            If Not (IsNothing(parentProperty)) Then
                parentProperty.SetValue(item, Me.Parent)
            End If
        End If
        MyBase.SetItem(index, item)
    End Sub
#End Region
End Class
