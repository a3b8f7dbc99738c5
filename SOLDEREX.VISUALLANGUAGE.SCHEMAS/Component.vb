' Component is a serializable design item with a position, a size and a stacking order. Each of
' these raises a change notification when it is set. Its ports are not stored in a list: they are
' found by reflection over its own Port-typed properties. The shared helpers follow the document's
' Connection items from a port ID on one end to the Port object on the other end, using
' GetPortByID on the component they find.
Imports System.Windows

<Serializable>
Public Class Component
    Inherits DesignItem
    Public Sub New()
        MyBase.New
    End Sub
    Private pX As Double
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Category("Location")>
    <System.ComponentModel.DisplayName("Left")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property X As Double
        Get
            Return pX
        End Get
        Set(value As Double)
            ' Every setter stores the value and then calls NotifyChanged with the property name.
            ' There is no equality check, so assigning the same value still raises a notification.
            pX = value
            Me.NotifyChanged({"X"})
        End Set
    End Property
    Private pY As Double
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Category("Location")>
    <System.ComponentModel.DisplayName("Top")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property Y As Double
        Get
            Return pY
        End Get
        Set(value As Double)
            pY = value
            Me.NotifyChanged({"Y"})
        End Set
    End Property

    Private pWidth As Double
    <System.ComponentModel.Browsable(False)>
    Public Property Width As Double
        Get
            Return pWidth
        End Get
        Set(value As Double)
            pWidth = value
            Me.NotifyChanged({"Width"})
        End Set
    End Property
    Private pHeight As Double
    <System.ComponentModel.Browsable(False)>
    Public Property Height As Double
        Get
            Return pHeight
        End Get
        Set(value As Double)
            pHeight = value
            Me.NotifyChanged({"Height"})
        End Set
    End Property
    Private pOrder As Integer
    <System.ComponentModel.Browsable(False)>
    Public Property Order As Integer
        Get
            Return pOrder
        End Get
        Set(value As Integer)
            pOrder = value
            NotifyChanged({"Order"})
        End Set
    End Property

    ''' <summary>
    ''' The base implementation does nothing with the document and returns True.
    ''' </summary>
    Public Overridable Function Invoke(doc As DesignDocument) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The port list is rebuilt by reflection on every call. The first port whose ID equals the
    ''' argument exactly, with case counted, is returned, or Nothing if none matches.
    ''' </summary>
    Overridable Function GetPortByID(ID As String) As Port
        Return Me.GetPorts.Where(Function(p) p.ID.Equals(ID)).FirstOrDefault
    End Function
    Overridable Function GetPorts() As List(Of Port)
        Dim ports As New List(Of Port)
        ' A property counts as a port when its declared type is Port or a subclass of it. The
        ' property's current value is added as it is, so a port property that holds Nothing adds a
        ' Nothing entry to the list.
        For Each prop In Me.GetType.GetProperties
            If prop.PropertyType.Equals(GetType(Port)) Or prop.PropertyType.IsSubclassOf(GetType(Port)) Then ports.Add(prop.GetValue(Me, Nothing))
        Next
        Return ports
    End Function
    Overridable Sub OnDrop(args As DragEventArgs)

    End Sub

    ''' <summary>
    ''' The method returns Nothing if doc is Nothing or if no connection, source component or source
    ''' port is found. Only the first connection whose SinkPortID matches is used, and the match is
    ''' on the port ID alone, not on the owning component.
    ''' </summary>
    Shared Function GetSourcePortBySinkPortID(ByVal doc As DesignDocument, ByVal sinkPortID As String) As Port
        If doc IsNot Nothing Then
            ' AndAlso ensures that DirectCast runs only on items that have already passed the
            ' Connection-or-subclass type test.
            Dim Conn As Connection = doc.Items.Where(Function(c) (c.GetType.Equals(GetType(Connection)) Or c.GetType.IsSubclassOf(GetType(Connection))) AndAlso DirectCast(c, Connection).SinkPortID.Equals(sinkPortID)).FirstOrDefault
            If Conn IsNot Nothing Then
                ' The source component is the first document item whose ID equals the connection's
                ' SourceComponentID.
                Dim TargetComponent As Component = doc.Items.Where(Function(c) c.ID.Equals(Conn.SourceComponentID)).FirstOrDefault
                If TargetComponent IsNot Nothing Then
                    Dim TargetPort As Port = TargetComponent.GetPortByID(Conn.SourcePortID)
                    If TargetPort IsNot Nothing Then Return TargetPort
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' This mirrors GetSourcePortBySinkPortID. It takes the first connection whose SourcePortID
    ''' matches and resolves the sink side through SinkComponentID and SinkPortID, returning Nothing
    ''' at any missing step.
    ''' </summary>
    Shared Function GetSinkPortBySourcePortID(ByVal doc As DesignDocument, ByVal sourcePortID As String) As Port
        If doc IsNot Nothing Then
            Dim Conn As Connection = doc.Items.Where(Function(c) (c.GetType.Equals(GetType(Connection)) Or c.GetType.IsSubclassOf(GetType(Connection))) AndAlso DirectCast(c, Connection).SourcePortID.Equals(sourcePortID)).FirstOrDefault
            If Conn IsNot Nothing Then
                Dim TargetComponent As Component = doc.Items.Where(Function(c) c.ID.Equals(Conn.SinkComponentID)).FirstOrDefault
                If TargetComponent IsNot Nothing Then
                    Dim TargetPort As Port = TargetComponent.GetPortByID(Conn.SinkPortID)
                    If TargetPort IsNot Nothing Then Return TargetPort
                End If
            End If
        End If
        Return Nothing
    End Function

End Class
