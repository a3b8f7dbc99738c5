' Declares the contracts for the studio's object tree. Each node carries its own ID plus parent,
' activity and process IDs, and holds a Parent link and a child Items collection that changes
' through AddItem and RemoveItem. IObjectReference points at another object by its ID and its root
' parent ID, and iVariablesHost exposes child items with a lookup by ID. UIActions lists the UI
' operations, each with a readable Description label.
Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' Interface for all studio internal objects
''' </summary>
Public Interface IAutxObject
    Property ObjectID As String
    Property ParentID As String
    Property ActivityID As String
    Property ProcessID As String
    Property Parent As AutxObject
    ''' <summary>
    ''' Children are kept in a ParentedObservableCollection, so the collection type itself is tied
    ''' to parent tracking, separate from the Parent property.
    ''' </summary>
    Property Items As ParentedObservableCollection(Of AutxObject)
    Sub AddItem(item As AutxObject)
    Sub RemoveItem(item As AutxObject)
End Interface

Public Interface IObjectReference
    Property RefObjectID As String
    Property RefObjectRootParentID As String
    Property ComponentID As String
    Property ActivityID As String
    Property ProcessID As String
End Interface

Public Interface iVariablesHost
    Property Items As ParentedObservableCollection(Of AutxObject)
    ''' <summary>
    ''' Returns a single AutxObject for a given ID, so IDs are expected to be unique within the
    ''' host.
    ''' </summary>
    Function FindObjectByID(ObjectID As String) As AutxObject
End Interface

''' <summary>
''' Represents any variant action types
''' </summary>
Public Enum UIActions
    ''' <summary>
    ''' The Description text is the user-facing label, while the member name stays the stored value.
    ''' </summary>
    <Description("None")> [None]
    <Description("Click")> Click
    <Description("Get text")> GetText
    <Description("Send keys")> SendKeys
    <Description("Set text")> SetText
    <Description("Double click")> DoubleClick
    <Description("Focus")> Focus
    <Description("Select item")> SelectItem
    <Description("Check")> Check
    <Description("Uncheck")> Uncheck
    <Description("Get image")> GetImage
    <Description("Get table")> GetTable
    <Description("Wait for create")> WaitForCreate
End Enum
