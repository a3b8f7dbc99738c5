' Runs delegates synchronously on the WPF application's dispatcher thread and brings any exception
' they raise back to the calling thread. Both Dispatch overloads first check that a current
' Application and its dispatcher exist, then block on Dispatcher.Invoke. SetMainWindowAsOwner uses
' the action overload to parent a window under the main window, and it logs failures instead of
' throwing.
Imports System.Windows

Public Module Dispatcher
    Public Sub Dispatch(ByVal action As Action)

        If (Application.Current Is Nothing) Then
            Throw New Exception("Application.Current is null or not an object.")
        End If

        If (Application.Current.Dispatcher Is Nothing) Then
            Throw New Exception("Application.Current.MainWindow is null or not an object.")
        End If

        ' The exception is captured inside the lambda so that, after Invoke returns, it is
        ' rethrown on the caller's thread rather than escaping from the dispatcher call.
        Dim backgroundException As Exception = Nothing
        Application.Current.Dispatcher.Invoke(
            Sub()
                Try
                    action.Invoke()
                Catch ex As Exception
                    backgroundException = ex
                End Try
            End Sub
        )

        If (backgroundException IsNot Nothing) Then
            Throw backgroundException
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the action overload but returns the delegate's result. When func throws, the
    ''' lambda returns Nothing and the captured exception is rethrown instead of being returned.
    ''' </summary>
    Public Function Dispatch(ByVal func As Func(Of Object)) As Object
        If (Application.Current Is Nothing) Then
            Throw New Exception("Application.Current is null or not an object.")
        End If

        If (Application.Current.Dispatcher Is Nothing) Then
            Throw New Exception("Application.Current.MainWindow is null or not an object.")
        End If

        Dim backgroundException As Exception = Nothing
        Dim ReturnObject As Object = Application.Current.Dispatcher.Invoke(
            Function()
                Try
                    Return func.Invoke()
                Catch ex As Exception
                    backgroundException = ex
                End Try
            End Function
        )

        If (backgroundException IsNot Nothing) Then
            Throw backgroundException
        End If

        Return ReturnObject
    End Function


    Public Sub SetMainWindowAsOwner(window As Window)
        Try
            Dispatch(
            Sub()
                If Application.Current IsNot Nothing Then
                    If Application.Current.MainWindow IsNot Nothing Then

                        ' A window cannot own itself, so the main window is left without an owner.
                        If Not window.Equals(Application.Current.MainWindow) Then
                            window.Owner = Application.Current.MainWindow
                        End If

                    End If
                End If
            End Sub)
        Catch ex As Exception
            ' This also covers a missing Application, because Dispatch throws before the lambda
            ' ever runs.
            Logger.Write(ex, "An exception while setting main window as owner.", False)
        End Try
    End Sub
End Module
