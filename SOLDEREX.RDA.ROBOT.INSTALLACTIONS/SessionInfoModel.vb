' Models one logged-on session and reads all of them from Windows. GetAllSessions runs the system
' query.exe with the "user" argument and captures its text output. It turns WOW64 file redirection
' off just around the start and read. It drops the header line and maps each row that splits into
' exactly seven tokens to a SessionInfoModel. CurrentSessionId reports the session of the running
' process.
Imports System.Runtime.InteropServices

Public Class SessionInfoModel

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' MachineName is always the local machine, and SessionToken is never set by GetAllSessions.
    ''' </summary>
    Public Property MachineName As String
    Public Property Username As String
    Public Property SessionName As String
    Public Property SessionID As String
    Public Property LogonTime As Date
    Public Property SessionState As String
    Public Property SessionToken As String


    ''' <summary>
    ''' This is the Terminal Services session id of this process, which can differ from the ids
    ''' listed by GetAllSessions.
    ''' </summary>
    Public Shared ReadOnly Property CurrentSessionId() As Integer
        Get
            Return Process.GetCurrentProcess().SessionId
        End Get
    End Property

    Public Shared Function GetAllSessions() As List(Of SessionInfoModel)
        Dim queryOutput As String = Nothing
        Using p As Process = New Process With {
            .StartInfo = New ProcessStartInfo(String.Format("{0}\query.exe", Environment.SystemDirectory), "user") With {
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True
                }
            }
            ' Turned off so that a 32-bit process on 64-bit Windows starts query.exe from the
            ' native System32 and not from SysWOW64. The setting applies per thread, so it is
            ' turned back on in Finally, also when starting or reading the query throws.
            SessionInfoModel.EnableWow64FSRedirection(False)
            Try
                p.Start()
                ' Standard output is read to the end before WaitForExit, so a full output pipe
                ' cannot hold the child process blocked while this side waits.
                queryOutput = p.StandardOutput.ReadToEnd()
                ' The error text is drained so that pipe does not fill, but its value is never
                ' used.
                Dim err = p.StandardError.ReadToEnd()
                p.WaitForExit()
                p.Close()
            Finally
                SessionInfoModel.EnableWow64FSRedirection(True)
            End Try

        End Using
        If Not String.IsNullOrEmpty(queryOutput) Then
            Dim lines = queryOutput.Split(Environment.NewLine).ToList()
            ' The first line is the column header, not a session.
            lines.RemoveAt(0)
            If lines.Count > 0 Then
                Dim result As New List(Of SessionInfoModel)
                For Each row In lines
                    ' Columns are separated by runs of spaces, so empty and whitespace-only pieces
                    ' are dropped to leave one token per field.
                    Dim tokens = row.Split(" "c).Where(Function(f) Not String.IsNullOrWhiteSpace(f)).ToArray()

                    ' Tokens are user, session name, id, state, idle time, logon date and logon
                    ' time, and the idle time is ignored. A row with an empty column or an extra
                    ' word gives another count and is skipped.
                    If tokens.Count = 7 Then
                        ' query.exe marks the caller's own session by prefixing its user name with
                        ' ">", so that character is removed.
                        result.Add(New SessionInfoModel With {
                                   .MachineName = Environment.MachineName,
                                   .Username = tokens(0).Replace(">", "").Trim,
                                   .SessionName = tokens(1),
                                   .SessionID = tokens(2),
                                   .SessionState = tokens(3),
                                   .LogonTime = Date.Parse(String.Format("{0} {1}", tokens(5), tokens(6)), Threading.Thread.CurrentThread.CurrentCulture)
                                   })
                    End If
                Next
                ' The list can be empty when no row had seven tokens, and Date.Parse throws,
                ' ending the call, if the date and time do not match the current culture.
                Return result
            End If
        End If
        ' Nothing, not an empty list, is returned when there is no output or only the header line.
        Return Nothing
    End Function

#Region "PInvoke"

    ''' <summary>
    ''' Binds to Wow64EnableWow64FsRedirection, which turns redirection on or off for the calling
    ''' thread only.
    ''' </summary>
    <DllImport("Kernel32.Dll", EntryPoint:="Wow64EnableWow64FsRedirection")>
    Public Shared Function EnableWow64FSRedirection(ByVal enable As Boolean) As Boolean
    End Function
#End Region
End Class
