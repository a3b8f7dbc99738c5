' Implements the WPF ICommand contract by delegating to an action and a predicate supplied at
' construction. Execute runs the action and then raises OnCommand, so listeners can react even
' when no action was given. CanExecuteChanged stores no handlers of its own; it forwards them to
' CommandManager.RequerySuggested, so WPF re-queries CanExecute on its own schedule.
Imports System.Windows.Input

''' <summary>
''' Represents any AUTX command
''' </summary>
Partial Public Class Command
    Implements ICommand

    Public Event OnCommand(Parameter As Object)

    Public Sub New(action As Action(Of Object), canExecute As Predicate(Of Object))
        ExecuteAction = action
        CanExecuteAction = canExecute
    End Sub

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' The predicate is invoked with no null check, so canExecute must not be Nothing whenever
    ''' CanExecute can be called.
    ''' </summary>
    Public Overridable Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return CanExecuteAction.Invoke(parameter)
    End Function

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            ' Subscribers are attached to the global RequerySuggested event, so they are notified
            ' when WPF suggests a requery.
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler

        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler

        RaiseEvent(sender As Object, e As System.EventArgs)
            CanExecute(sender)
        End RaiseEvent
    End Event

    Public Overridable Sub Execute(parameter As Object) Implements ICommand.Execute
        ' The null-conditional call lets a command built without an action still raise OnCommand.
        ExecuteAction?.Invoke(parameter)
        ' OnCommand fires only after the action returns; if the action throws, the event is not
        ' raised.
        RaiseEvent OnCommand(parameter)
    End Sub

    Public Sub Undo()

    End Sub

    Public Sub Redo()

    End Sub

End Class
