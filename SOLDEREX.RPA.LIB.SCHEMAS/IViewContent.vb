''' <summary>
''' Interface for editor
''' </summary>
Public Interface IViewContent
    ''' <summary>
    ''' Context is typed Object, so callers must cast it to the type they expect.
    ''' </summary>
    ReadOnly Property Context As Object
End Interface
