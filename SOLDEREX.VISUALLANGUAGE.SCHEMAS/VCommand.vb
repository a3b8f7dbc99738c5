Imports System.Windows.Input

''' <summary>
''' A command that views bind to: executing it raises OnCommand with the parameter.
''' </summary>
Public Class VCommand
    Implements ICommand

    Public Event OnCommand(parameter As Object)
    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        RaiseEvent OnCommand(parameter)
    End Sub
End Class
