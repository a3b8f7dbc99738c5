''' <summary>
''' Plain data holder for one version with comments, author and creation time.
''' </summary>
Public Class VersionModel
	Public Property ID As String
	Public Property Version As String
	Public Property Comments As String
	Public Property CreatedBy As String
	Public Property CreatedAt As DateTime

End Class
