' Base for bindable models: NotifyChanged raises PropertyChanged once per given name and sets a
' dirty flag.
Imports System.ComponentModel

Public MustInherit Class INPCBase
	Implements INotifyPropertyChanged
	''' <summary>
	''' Shared by every instance of every derived type, so any notification anywhere sets it until
	''' ResetChangeFlag.
	''' </summary>
	Private Shared HasChanged As Boolean = False
	Public Shared Sub ResetChangeFlag()
		HasChanged = False
	End Sub
	Public Shared Function ChangeDetected() As Boolean
		Return HasChanged
	End Function
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Public Overridable Sub NotifyChanged(ParamArray propertyNames() As String)
		For Each propertyName In propertyNames
			OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
		Next
	End Sub
	Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
		HasChanged = True
		RaiseEvent PropertyChanged(Me, e)
	End Sub
End Class
