''' <summary>
''' Plain data holder for an ID, a name and its packages.
''' </summary>
Public Class EntityModel
	Public Property ID As String
	Public Property Name As String
	Public Property Packages As List(Of PackageModel)
End Class
