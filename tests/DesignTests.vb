Imports SOLDEREX.VISUALLANGUAGE.SCHEMAS
Imports Xunit

''' <summary>
''' The two ports are created with each instance, so every PortedComponent carries its own port IDs.
''' </summary>
Friend Class PortedComponent
    Inherits Component
    Public Property Input As New Port
    Public Property Output As New Port
End Class

Public Class DesignTests
    ''' <summary>
    ''' Connections hold only component and port IDs. Every lookup below works from those IDs.
    ''' </summary>
    Private Shared Function Connect(doc As DesignDocument, source As Component, sourcePortID As String, sink As Component, sinkPortID As String) As Connection
        Dim connection As New Connection With {.SourceComponentID = source.ID, .SourcePortID = sourcePortID, .SinkComponentID = sink.ID, .SinkPortID = sinkPortID}
        doc.AddConnection(connection)
        Return connection
    End Function

    <Fact>
    Public Sub EditsComponentsAndConnections()
        Dim doc As New DesignDocument()
        Dim a = doc.AddDesignItem(Nothing, GetType(PortedComponent), 10, 20)
        Dim b = doc.AddDesignItem(Nothing, GetType(PortedComponent), 30, 40)
        Assert.Equal({10.0, 20.0}, {a.X, a.Y})
        Dim connection = Connect(doc, a, CType(a, PortedComponent).Output.ID, b, CType(b, PortedComponent).Input.ID)
        ' Both ends can be moved after the connection is added. Here its direction is reversed,
        ' from b's output to a's input.
        Assert.True(doc.ChangeSourceConnection(connection.ID, b.ID, CType(b, PortedComponent).Output.ID))
        Assert.True(doc.ChangeSinkConnection(connection.ID, a.ID, CType(a, PortedComponent).Input.ID))
        Assert.Equal({b.ID, a.ID}, {connection.SourceComponentID, connection.SinkComponentID})
        Assert.Same(a, doc.GetSinkComponents(CType(b, PortedComponent).Output, b.ID).Single())
        Assert.False(doc.ChangeSourceConnection("no such id", a.ID, ""))
        ' The connection counts as an item alongside the two components, which gives three.
        Assert.Equal(3, doc.Items.Count)
    End Sub

    <Fact>
    Public Sub CopyThenPasteRenumbersAndKeepsTheConnection()
        Dim doc As New DesignDocument()
        Dim a = doc.AddDesignItem(Nothing, GetType(Component), 0, 0)
        Dim b = doc.AddDesignItem(Nothing, GetType(Component), 0, 0)
        ' These ports belong to no component. Lookups match only the IDs stored on the connection.
        Dim output As New Port, input As New Port
        ' The connection is selected too, and both selected ends carry it: it is still copied once.
        Connect(doc, a, output.ID, b, input.ID).IsSelected = True
        a.IsSelected = True
        b.IsSelected = True
        doc.Paste(doc.Copy())
        Dim originals = {a.ID, b.ID}
        ' Pasted items are appended after the two components and the connection, so everything
        ' past index 3 is new.
        Dim pasted = doc.Items.Skip(3).ToList()
        Assert.Equal(originals.Length, pasted.OfType(Of Component).Count())
        Assert.All(pasted, Sub(i) Assert.DoesNotContain(i.ID, originals))
        Assert.All(pasted, Sub(i) Assert.False(i.IsSelected))
        Dim pastedA = pasted.OfType(Of Component)().First(), pastedB = pasted.OfType(Of Component)().Last()
        Dim pastedConnection = pasted.OfType(Of Connection)().Single()
        Assert.Equal({pastedA.ID, pastedB.ID}, {pastedConnection.SourceComponentID, pastedConnection.SinkComponentID})
        ' The component IDs are new, but the port IDs are kept. The pasted connection is therefore
        ' found through the original port with pastedA's ID.
        Assert.Same(pastedB, doc.GetSinkComponents(output, pastedA.ID).First())
        ' The original connection is untouched by the paste.
        Assert.Same(b, doc.GetSinkComponents(output, a.ID).Single())
    End Sub

    <Fact>
    Public Sub FollowsConnectionsBetweenPorts()
        Dim doc As New DesignDocument()
        Dim a As PortedComponent = doc.AddDesignItem(Nothing, GetType(PortedComponent), 0, 0)
        Dim b As PortedComponent = doc.AddDesignItem(Nothing, GetType(PortedComponent), 0, 0)
        Dim c As PortedComponent = doc.AddDesignItem(Nothing, GetType(PortedComponent), 0, 0)
        Connect(doc, a, a.Output.ID, b, b.Input.ID)
        Connect(doc, b, b.Output.ID, c, c.Input.ID)
        Assert.Equal({b}, doc.GetSinkComponents(a.Output, a.ID))
        Assert.Equal({a}, doc.GetSourceComponents(b.Input, b.ID))
        ' A matching port with the wrong component ID finds nothing, so both IDs must match.
        Assert.Empty(doc.GetSinkComponents(a.Output, b.ID))
        Assert.Empty(doc.GetSinkComponents(Nothing, a.ID))
        Assert.Single(doc.GetAllConnectionsByPortID(b.Input.ID, b.ID))
        ' The shared lookups search the document's connections. A Nothing document gives Nothing
        ' instead of throwing.
        Assert.Same(b.Output, Component.GetSourcePortBySinkPortID(doc, c.Input.ID))
        Assert.Same(c.Input, Component.GetSinkPortBySourcePortID(doc, b.Output.ID))
        Assert.Null(Component.GetSinkPortBySourcePortID(Nothing, b.Output.ID))
        Assert.True(b.Input.HasConnection(doc, b.ID))
        Assert.False(c.Output.HasConnection(doc, c.ID))
    End Sub

    <Fact>
    Public Sub UndoesAndRedoesEachTrackedChange()
        Dim doc As New DesignDocument()
        Dim output As New Port, input As New Port
        ' Each TrackChanges call marks an undo point before the next change. Undo and Redo then
        ' move over one change at a time: 3, 2, 1 and back up to 3 items.
        doc.TrackChanges()
        Dim a = doc.AddDesignItem(Nothing, GetType(Component), 0, 0)
        doc.TrackChanges()
        Dim b = doc.AddDesignItem(Nothing, GetType(Component), 0, 0)
        doc.TrackChanges()
        Connect(doc, a, output.ID, b, input.ID)
        Dim counts As New List(Of Integer) From {doc.Items.Count}
        For Each stepBack In {True, True, False, False}
            If stepBack Then doc.Undo() Else doc.Redo()
            counts.Add(doc.Items.Count)
        Next
        Assert.Equal({3, 2, 1, 2, 3}, counts)
        ' After redo, the restored connection links the same component IDs.
        Assert.Equal(b.ID, doc.GetSinkComponents(output, a.ID).Single().ID)
    End Sub
End Class
