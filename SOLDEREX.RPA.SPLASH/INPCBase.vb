' Base for bindable objects. NotifyChanged raises PropertyChanged once for each given name, in the
' order given, through the overridable OnPropertyChanged hook.
Imports System.ComponentModel


Public MustInherit Class INPCBase
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' With no names, nothing is raised. A repeated name raises its own event each time.
    ''' </summary>
    Public Overridable Sub NotifyChanged(ParamArray propertyNames() As String)
        For Each propertyName As String In propertyNames
            OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
        Next
    End Sub

    Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

End Class
