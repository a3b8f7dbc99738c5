''' <summary>
''' The token the instance issued at sign-in, as Orchestrator.Current holds it.
''' </summary>
Public Class OrchAuthToken
    Public Property access_token As String
    Public Property token_type As String
    Public Property expires_in As Integer
    Public Property refresh_token As String
    Public Property [error] As String
    Public Property error_description As String
    Public Property IssuedUtc As String
End Class
