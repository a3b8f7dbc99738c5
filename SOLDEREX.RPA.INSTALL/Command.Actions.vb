''' <summary>
''' The rest of Command: the action and predicate it runs, and a command that can always execute.
''' </summary>
Partial Public Class Command
    Public Delegate Sub OnCommandEventHandler(parameter As Object)

    Protected ExecuteAction As Action(Of Object)
    Protected CanExecuteAction As Predicate(Of Object)

    ''' <summary>
    ''' No action, so executing only raises OnCommand.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, Function(parameter) True)
    End Sub
End Class
