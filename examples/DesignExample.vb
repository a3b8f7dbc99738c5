Imports SOLDEREX.VISUALLANGUAGE.SCHEMAS

''' <summary>
''' 001: builds a document with two connected components, copies and pastes them, and prints the items
''' and the sink components found from each component's output port.
''' </summary>
Module DesignExample
    Sub Run()
        Dim doc As New DesignDocument With {.Name = "example"}
        Dim first = doc.AddDesignItem(Nothing, GetType(Component), 10, 10)
        Dim second = doc.AddDesignItem(Nothing, GetType(Component), 200, 10)
        Dim output As New Port, input As New Port
        doc.AddConnection(New Connection With {.SourceComponentID = first.ID, .SourcePortID = output.ID, .SinkComponentID = second.ID, .SinkPortID = input.ID})
        first.IsSelected = True
        second.IsSelected = True
        doc.Paste(doc.Copy())
        For Each item In doc.Items
            Dim connection = TryCast(item, Connection)
            Console.WriteLine($"{item.GetType().Name} {item.ID}" & If(connection Is Nothing, "", $": {connection.SourceComponentID} -> {connection.SinkComponentID}"))
        Next
        For Each component In doc.Items.OfType(Of Component)()
            Console.WriteLine($"sinks of {component.ID}: {String.Join(", ", doc.GetSinkComponents(output, component.ID).Select(Function(c) c.ID))}")
        Next
    End Sub
End Module
