Imports System.ComponentModel
''' <summary>
''' Gives derived view-model classes change notification: NotifyChanged raises PropertyChanged once
''' per name given, in order, through the overridable OnPropertyChanged, with this instance as
''' sender; passing no names raises nothing.
''' </summary>
Public MustInherit Class INPCBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Overridable Sub NotifyChanged(ParamArray propertyNames() As String)

        For Each propertyName As String In propertyNames
            OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
        Next

    End Sub

    Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

End Class
