''' <summary>
''' Holds one GraphQL error entry: its message text and its error type.
''' </summary>
Public Class GraphQLErrorModel
    Public Property message As String
    Public Property errorType As String
End Class
