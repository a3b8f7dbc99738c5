''' <summary>
''' Plain holder for one package version's identifiers, version text, comments, file name and
''' creation details, all as strings.
''' </summary>
Public Class PackageVersion
    Public Property ID As String
    Public Property Version As String
    Public Property Comments As String
    Public Property sys_id As String
    Public Property file_name As String
    Public Property CreatedAt As String
    Public Property CreatedBy As String
End Class
