''' <summary>
''' Plain holder for a skill package's sys id, version and table sys id, all strings.
''' </summary>
Public Class SkillPackageModel
    Public Property sysId As String
    Public Property version As String
    Public Property tableSysId As String
End Class
