''' <summary>
''' The state behind Command: the name shown in menus and the action and predicate given to the
''' constructor.
''' </summary>
Partial Public Class Command

    Private _Name As String
    Public Property ExecuteAction As Action(Of Object)
    Public Property CanExecuteAction As Predicate(Of Object)

    ''' <summary>
    ''' No action and a predicate that always allows: the work is done by the OnCommand handlers.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, Function(parameter) True)
    End Sub

End Class
