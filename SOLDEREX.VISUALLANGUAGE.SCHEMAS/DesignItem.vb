' Forms the base for every item placed in a design document. Each item gets a fresh GUID ID when
' constructed, and it carries selection and change-status flags that raise change notifications.
' It also offers empty overridable mouse and key handlers for subclasses.
Imports System.Windows.Input
Imports System.Xml.Serialization
Public Class DesignItem
    Inherits INPCBase
    Public Sub New()
        ' Deserialization and Paste both overwrite this constructor-assigned ID afterwards.
        Me.ID = System.Guid.NewGuid.ToString()
    End Sub
    ''' <summary>
    ''' These handlers do nothing here and exist for subclasses to override.
    ''' </summary>
    Public Overridable Sub MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)

    End Sub
    Public Overridable Sub MouseDown(sender As Object, e As MouseButtonEventArgs)

    End Sub
    Public Overridable Sub MouseUp(sender As Object, e As MouseButtonEventArgs)

    End Sub
    Public Overridable Sub MouseEnter(sender As Object, e As MouseEventArgs)

    End Sub
    Public Overridable Sub MouseLeave(sender As Object, e As MouseEventArgs)

    End Sub
    Public Overridable Sub KeyDown(sender As Object, e As KeyEventArgs)

    End Sub
    Dim _ID As String
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.Browsable(False)>
    Public Overridable Property ID As String
        Set(value As String)
            ' Unlike the other properties, the ID setter raises no change notification.
            _ID = value

        End Set
        Get
            Return _ID
        End Get
    End Property
    Private pParentID As String
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.Browsable(False)>
    Public Overridable Property ParentID As String
        Set(value As String)
            pParentID = value
            NotifyChanged("ParentID")
        End Set
        Get
            Return pParentID
        End Get
    End Property
    Private pIsSelected As Boolean
    ''' <summary>
    ''' Selection is not serialized, so saved, copied and snapshot items come back unselected.
    ''' </summary>
    <XmlIgnore()>
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.Browsable(False)>
    Public Overridable Property IsSelected As Boolean
        Set(value As Boolean)
            pIsSelected = value
            NotifyChanged("IsSelected")
        End Set
        Get
            Return pIsSelected
        End Get
    End Property
    Private pChangeStatus As ChangeStatuses
    ''' <summary>
    ''' ChangeStatus is not serialized either, so it does not survive a save, a paste or an undo
    ''' snapshot.
    ''' </summary>
    <XmlIgnore()>
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.Browsable(False)>
    Public Property ChangeStatus As ChangeStatuses
        Set(value As ChangeStatuses)
            pChangeStatus = value
            NotifyChanged("ChangeStatus")
        End Set
        Get
            Return pChangeStatus
        End Get
    End Property

End Class
