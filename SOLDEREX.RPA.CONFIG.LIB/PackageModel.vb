''' <summary>
''' Plain data holder for a package with its list of versions.
''' </summary>
Public Class PackageModel
	Public Property ID As String
	Public Property Name As String
	Public Property Versions As List(Of VersionModel)

	Public Property PackageType As String
End Class
