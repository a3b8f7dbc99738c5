''' <summary>
''' Holds an ID and a name; each setter stores the value, then raises a change notification that
''' also sets the shared change flag.
''' </summary>
Public Class DomainModel
	Inherits INPCBase
	Private pID As String
	Private pName As String
	Public Property ID As String
		Get
			Return pID
		End Get
		Set(value As String)
			pID = value
			NotifyChanged("ID")
		End Set
	End Property
	Public Property Name As String
		Get
			Return pName
		End Get
		Set(value As String)
			pName = value
			NotifyChanged("Name")
		End Set
	End Property
End Class
