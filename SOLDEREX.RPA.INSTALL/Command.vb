' Wraps an action and a predicate as a WPF ICommand: Execute runs the action, if any, then raises
' OnCommand, while CanExecute defers to the predicate.
Imports System
Imports System.Windows.Input

Partial Public Class Command
    Implements ICommand

    ''' <summary>
    ''' Raised after every Execute call, even without an action, so listeners see each invocation
    ''' and its parameter.
    ''' </summary>
    Public Event OnCommand As OnCommandEventHandler


    Public Sub New(action As Action(Of Object),
                   canExecute As Predicate(Of Object))

        Me.ExecuteAction = action
        Me.CanExecuteAction = canExecute
    End Sub
    Public Overridable Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return Me.CanExecuteAction(parameter)
    End Function
    ''' <summary>
    ''' Handlers go to CommandManager.RequerySuggested, so bound controls re-query CanExecute on
    ''' WPF's own triggers without manual raising.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            CanExecute(sender)
        End RaiseEvent
    End Event
    Public Overridable Sub Execute(parameter As Object) Implements ICommand.Execute
        ' With no action, Execute only raises OnCommand.
        If (Me.ExecuteAction IsNot Nothing) Then
            Me.ExecuteAction(parameter)
        End If
        ' raise event
        RaiseEvent OnCommand(parameter)
    End Sub
    Public Sub Undo()
    End Sub
    Public Sub Redo()
    End Sub
End Class
