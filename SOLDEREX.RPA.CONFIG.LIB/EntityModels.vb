''' <summary>
''' Plain data holder pairing an ID with a name, without notifications.
''' </summary>
Public Class EntityModels
	Public Property ID As String
	Public Property Name As String
End Class
