' Handles the command line at startup and logs any exception the dispatcher does not handle. When
' the first argument is a URI whose query carries a non-empty "state" value, it passes that
' argument to a CallbackManager and ends the process. Otherwise it keeps the argument in
' ProjectFilePath, and a second argument of "env" sets OpenWith, which the main window reads.
Imports System.Windows
Imports SOLDEREX.COMMON.LOG
Imports SOLDEREX.RPA.CONFIG.LIB
Imports System.Web

Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.
    Public Shared ProjectFilePath As String = String.Empty
    Public Shared OpenWith As Boolean = False

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)
        If e.Args IsNot Nothing Then
            If e.Args.Length > 0 Then
                Try
                    Dim startUri = New Uri(e.Args(0))
                    ' If the query has no "state" key, ParseQueryString yields Nothing, so Trim
                    ' throws and the general Catch below handles it. An argument that is not an
                    ' absolute URI fails in the Uri constructor and ends up in the same place.
                    Dim state As String = (HttpUtility.ParseQueryString(startUri.Query))("state").Trim()
                    If Not String.IsNullOrEmpty(state) Then
                        Dim callback As New CallbackManager(state)
                        callback.RunClient(e.Args(0))
                        Environment.Exit(0)
                    End If
                Catch ex As System.TimeoutException
                    Logger.Write(ex, "No pipe listening")
                    Environment.Exit(0)
                Catch ex As Exception
                    Logger.Write(ex, "Host started")
                End Try
                ProjectFilePath = e.Args(0).Trim()

            End If
            If e.Args.Length > 1 Then
                ' The comparison is ordinal and case-sensitive, so only the exact text "env" sets
                ' OpenWith.
                If e.Args(1).Equals("env") Then
                    OpenWith = True
                End If
            End If
        End If
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Logger.Write(e.Exception, "Unhandeld exception occured.")
    End Sub
End Class
