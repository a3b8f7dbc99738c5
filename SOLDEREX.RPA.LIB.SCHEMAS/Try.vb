''' <summary>
''' Runs a delegate and swallows any exception it throws: the Action form just returns, the object
''' form and Get return Nothing, and the generic form returns the default value of T.
''' </summary>
Public Class [Try]
    Public Shared Sub Execute(ByVal func As Action)
        Try
            func()
        Catch x As Exception

        End Try
    End Sub

    Public Shared Function Execute(ByVal func As Func(Of Object)) As Object
        Try
            Return func()
        Catch x As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Execute(Of T)(ByVal func As Func(Of T)) As T
        Try
            Return func()
        Catch x As Exception

        End Try
    End Function
    Public Shared Function [Get](Func As Func(Of Object)) As Object
        Return Execute(Func)
    End Function
End Class
