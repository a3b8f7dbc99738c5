''' <summary>
''' Plain data holder for a package's ID, name, type and type value.
''' </summary>
Public Class Package
	Public Property ID As String
	Public Property Name As String
	Public Property PackageType As String
	Public Property PackageTypeValue As String
End Class
