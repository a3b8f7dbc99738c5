' Runs a delegate and swallows anything it throws, so callers such as the exception formatter
' receive Nothing or a default value.
Option Strict On
Option Explicit On
Option Infer On

Public Class [Try]
    Public Shared Sub Execute(ByVal func As Action)
        Try
            func.Invoke()
        Catch
        End Try
    End Sub

    Public Shared Function Execute(ByVal func As Func(Of Object)) As Object
        Try
            Return func.Invoke()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The empty Catch falls through, so a failure returns the default of T.
    ''' </summary>
    Public Shared Function Execute(Of T)(ByVal func As Func(Of T)) As T
        Try
            Return func.Invoke()
        Catch
        End Try
    End Function

    Public Shared Function [Get](ByVal func As Func(Of Object)) As Object
        Return [Try].Execute(func)
    End Function
End Class
