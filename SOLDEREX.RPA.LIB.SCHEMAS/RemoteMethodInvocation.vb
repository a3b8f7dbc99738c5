' Client side of a request/reply exchange over a local named pipe, plus helpers for Windows
' sessions. RemoteMethodInvokeClient opens a fresh pipe to "Global\PIPE_REMOTE_EXEC_<postfix>" for
' each CallService. It writes one RemoteMethodInfo as XML, reads the host's XML reply back into a
' RemoteMethodInfo and closes the pipe, so the postfix decides which host gets the call.
' SessionInfoModel parses the output of "query session" into one model per line. It uses that list
' to pick another session of the same user, and it starts programs inside a given session through
' a session-bound COM class factory.
Imports System
Imports System.IO
Imports System.IO.Pipes
Imports System.Security.Principal
Imports System.Xml.Serialization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Public Class RemoteMethodInvokeClient
    Private Const PIPE_REMOTE_EXEC As String = "Global\PIPE_REMOTE_EXEC"
    ''' <summary>
    ''' Connect replaces this on every call and Disconnect sets it to Nothing, so it is live only
    ''' during a CallService.
    ''' </summary>
    Private _pcs As NamedPipeClientStream
    Private extraTypes As Type() = {GetType(RemoteMethodParamInfo), GetType(List(Of RemoteMethodInfo))}
    ''' <summary>
    ''' CallService sets this before WriteMessage and ReadMessage run, and both read it from this
    ''' field rather than from a parameter.
    ''' </summary>
    Private serializer As XmlSerializer
    Private Shared serializers As New Concurrent.ConcurrentDictionary(Of String, XmlSerializer)
    ''' <summary>
    ''' Until SetServiceNamePostfix runs, this is unset and the pipe name Connect builds ends in a
    ''' bare underscore.
    ''' </summary>
    Private serverPipenamePostfix As String

    ''' <summary>
    ''' Created on the first read of Current and kept for the life of the process; CallService runs
    ''' its pipe steps on this instance.
    ''' </summary>
    Private Shared pCurrent As RemoteMethodInvokeClient
    Public Shared ReadOnly Property Current As RemoteMethodInvokeClient
        Get
            If pCurrent Is Nothing Then pCurrent = New RemoteMethodInvokeClient()
            Return pCurrent
        End Get
    End Property

    ''' <summary>
    ''' Connect builds the pipe name from this, so it must be set before CallService. For example,
    ''' "1_x64" gives "Global\PIPE_REMOTE_EXEC_1_x64".
    ''' </summary>
    Public Sub SetServiceNamePostfix(ByVal postfix As String)
        serverPipenamePostfix = postfix
    End Sub

    ''' <summary>
    ''' Makes one round trip: connect, send data, read one reply, disconnect. Any exception from
    ''' writing, reading or deserializing is logged and Nothing is returned. The pipe is closed in
    ''' Finally whether the call succeeds or fails.
    ''' </summary>
    Public Function CallService(ByVal data As RemoteMethodInfo, Optional extraTypes As Type() = Nothing) As RemoteMethodInfo
        ' The result isn't checked. When all three attempts fail, writing to the unconnected pipe
        ' throws, and the Catch below handles it.
        pCurrent.Connect()
        Try

            ' XmlAttributes with XmlIgnore False replace whatever XML attributes
            ' MethodEditorDataTypeParam.Value declares, so Value is written and read in messages.
            ' These overrides count only when a serializer is first built for a key.
            Dim [overrides] = New XmlAttributeOverrides()
            Dim attrs = New XmlAttributes()
            attrs.XmlIgnore = False
            [overrides].Add(GetType(MethodEditorDataTypeParam), "Value", attrs)

            ' Built once for each set of extraTypes the callers pass and then reused, because a
            ' serializer with extra types generates an assembly that is never unloaded. The root is
            ' named RemoteMethodInfo with an empty namespace, and ReadMessage stops at that closing tag.
            serializer = serializers.GetOrAdd(String.Join(";", If(extraTypes, Type.EmptyTypes).Select(Function(t) t.AssemblyQualifiedName)), Function(key) New XmlSerializer(GetType(RemoteMethodInfo), [overrides], extraTypes, New XmlRootAttribute("RemoteMethodInfo"), ""))

            ' WriteMessage returns only after the host has drained the pipe, and then ReadMessage
            ' reads the reply from the same stream.
            pCurrent.WriteMessage(data, _pcs)
            Return pCurrent.ReadMessage(_pcs)

        Catch ex As Exception
            Logger.Write(ex, "Communication Error:")
        Finally
            pCurrent.Disconnect()
        End Try
        Return Nothing
    End Function

    Public Function Ping() As Boolean
        ' Returns True only when a reply arrives and its ReturnParam.Value is true. A failed call
        ' yields Nothing and thus False.
        Dim reply = CallService(New RemoteMethodInfo With {.MethodName = "PING"}, Nothing)
        If reply IsNot Nothing Then
            Return reply.ReturnParam.Value
        Else
            Return False
        End If
    End Function

    Public Function ClearAllContextsForSession() As Boolean
        ' Sends one clear call for each IsolatedPlatforms member, using the postfix "<current
        ' session id>_<member name>" that ExecuteRemotely gives the helper it starts. The postfix
        ' stays set to the last member afterwards. Returns True whatever the individual calls return.
        For Each platform As Integer In System.Enum.GetValues(GetType(AutxObject.IsolatedPlatforms))
            SetServiceNamePostfix($"{Process.GetCurrentProcess.SessionId}_{System.Enum.GetName(GetType(AutxObject.IsolatedPlatforms), platform)}")
            CallService(New RemoteMethodInfo With {.MethodName = "CLEAREXECUTIONCONTEXT"})
        Next
        Return True
    End Function

    ''' <summary>
    ''' Serializes into memory first and sends the whole XML with one WriteLine, so the host
    ''' receives the document followed by a line break.
    ''' </summary>
    Private Sub WriteMessage(ByVal data As RemoteMethodInfo, ByVal stream As PipeStream)
        Dim writer As StreamWriter = New StreamWriter(stream)
        ' Without AutoFlush the text would stay in the writer's buffer and never reach the pipe
        ' before WaitForPipeDrain.
        writer.AutoFlush = True

        Using ms = New MemoryStream
            serializer.Serialize(ms, data)
            Logger.Write("Successfully serialized data", LogMsgType.Error)
            ms.Position = 0
            writer.WriteLine(Encoding.UTF8.GetString(ms.ToArray))
            ' Blocks until the host has read everything written.
            stream.WaitForPipeDrain()
            Logger.Write("Successfully wrote data to host", LogMsgType.Error)
        End Using
        ' The writer is dropped rather than disposed, because disposing a StreamWriter also closes
        ' the pipe that ReadMessage still needs.
        writer = Nothing
    End Sub

    ''' <summary>
    ''' Reads lines until one contains the closing root tag or the host closes the pipe. Each line
    ''' is appended with a line break, so string values keep their lines and spaces. The reader
    ''' isn't disposed, so the pipe stays open for Disconnect.
    ''' </summary>
    Private Function ReadMessage(ByVal stream As PipeStream) As RemoteMethodInfo
        Dim response As String = String.Empty
        Dim reply As RemoteMethodInfo = Nothing

        Using ms = New MemoryStream

            Dim line As String = String.Empty
            Dim reader As StreamReader = New StreamReader(stream)
            ' Example: for an indented reply, the loop stops at the line holding
            ' "</RemoteMethodInfo>" without waiting for the host to close the pipe. A reply
            ' lacking that tag is read until the end of the stream.
            Do
                line = reader.ReadLine
                If Not line Is Nothing Then
                    response &= line & vbLf
                    If line.Contains("</RemoteMethodInfo>") Then Exit Do
                End If
            Loop Until line Is Nothing
            reader = Nothing
        End Using
        Logger.Write(response, LogMsgType.Verbose)
        ' An empty response, such as when the host closes the pipe without writing, leaves reply
        ' as Nothing.
        If Not String.IsNullOrEmpty(response) Then
            Using replyStream = New MemoryStream(Encoding.UTF8.GetBytes(response))
                ' Uses the serializer CallService set, so the reply must have the same root and
                ' extra types as the request.
                reply = serializer.Deserialize(replyStream)
            End Using
        End If
        Logger.Write("Successfully deserialized data", LogMsgType.Error)

        Return reply
    End Function

    ''' <summary>
    ''' Always starts from a new stream to the local machine. A new stream is never connected yet,
    ''' so up to three one-second attempts follow; for example, a host that appears after 1.5
    ''' seconds is reached on the second attempt. Returns False after the third timeout or error.
    ''' </summary>
    Private Function Connect() As Boolean
        Dim pipeName As String = $"{PIPE_REMOTE_EXEC}_{serverPipenamePostfix}"
        If _pcs IsNot Nothing Then
            _pcs.Dispose()
            _pcs = Nothing
        End If
        _pcs = New NamedPipeClientStream(pipeName)
        Dim retry As Integer = 3
        Dim count As Integer = 0

        If Not _pcs.IsConnected Then
            Do
                Logger.Write("Connecting to Host on " & pipeName, LogMsgType.Error)
                Try
                    _pcs.Connect(1000)
                    Logger.Write("Connected to Host on " & pipeName, LogMsgType.Error)
                    Return True
                Catch ex As Exception
                    count += 1
                End Try

            Loop While count < retry
        End If
        Return False
    End Function

    ''' <summary>
    ''' Does nothing and returns False when no connected stream exists, for example after a failed
    ''' Connect. The next Connect then replaces that stream.
    ''' </summary>
    Private Function Disconnect() As Boolean
        If _pcs IsNot Nothing AndAlso _pcs.IsConnected Then
            Logger.Write("Disconnecting from  Host on " & $"{PIPE_REMOTE_EXEC}_{serverPipenamePostfix}", LogMsgType.Error)
            _pcs.Close()
            _pcs.Dispose()
            _pcs = Nothing
            Logger.Write("Disconnected from Host on " & $"{PIPE_REMOTE_EXEC}_{serverPipenamePostfix}", LogMsgType.Error)
            Return True
        End If

        Return False

    End Function


End Class

Public Class SessionInfoModel

    ''' <summary>
    ''' Writes the child session ID of the current session into SessionId.
    ''' GetParentSessionIDForCurrentSession reads it only when the call returns True.
    ''' </summary>
    <DllImport("Wtsapi32.dll", EntryPoint:="WTSGetChildSessionId")>
    Public Shared Function WTSGetChildSessionId(ByRef SessionId As UInteger) As Boolean
    End Function

    <DllImport("Wtsapi32.dll", EntryPoint:="WTSLogoffSession", SetLastError:=True)>
    Public Shared Function WTSLogoffSession(hServer As IntPtr, ByVal SessionId As UInteger, ByVal bWait As Boolean) As Boolean
    End Function

    <DllImport("Kernel32.Dll", EntryPoint:="Wow64EnableWow64FsRedirection")>
    Public Shared Function EnableWow64FSRedirection(ByVal enable As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Used as the class in the session moniker that StartProgramInSession builds.
    ''' </summary>
    Private Shared ReadOnly CLSID_SESSIONAGENT As Guid = Guid.Parse("5e9ddec7-5767-11cf-beab-00aa006c3606")

    Public Property MachineName As String

    Public Property Username As String

    Public Property SessionName As String

    ''' <summary>
    ''' Stored as the text parsed from query output, so comparisons elsewhere use the session number
    ''' as a string.
    ''' </summary>
    Public Property SessionID As String

    Public Property LogonTime As DateTime

    Public Property SessionState As String

    Public Property SessionToken As String

    Public Shared ReadOnly Property CurrentSessionId As Integer
        Get
            Return Process.GetCurrentProcess.SessionId
        End Get
    End Property

    ''' <summary>
    ''' Runs "query session" and turns each line after the header into a model holding this
    ''' machine's name, the user and the ID. SessionName, LogonTime, SessionState and SessionToken
    ''' are left unset. Returns Nothing when the query prints nothing or only the header.
    ''' </summary>
    Shared Function GetAllSessions() As List(Of SessionInfoModel)
        Dim output As String = Nothing

        Dim p = New Process()
        p.StartInfo = New ProcessStartInfo($"{Environment.SystemDirectory}\query.exe", "session") With {
        .UseShellExecute = False,
        .RedirectStandardOutput = True,
        .RedirectStandardError = True,
        .CreateNoWindow = True
        }

        Using queryProcess As Process = p
            ' Turns off WOW64 redirection so that a 32-bit process starts the System32 query.exe,
            ' not the SysWOW64 one. Redirection is per thread and is turned back on in Finally,
            ' also when starting or reading the query throws.
            EnableWow64FSRedirection(False)
            Try
                queryProcess.Start()
                output = queryProcess.StandardOutput.ReadToEnd()
                ' Error text is read and dropped; only standard output is parsed.
                queryProcess.StandardError.ReadToEnd()
                queryProcess.WaitForExit()
                queryProcess.Close()
            Finally
                EnableWow64FSRedirection(True)
            End Try
        End Using

        ' Result is not blank
        If Not String.IsNullOrEmpty(output) Then
            ' Split each lines
            Dim lines As List(Of String) = output.Split(Environment.NewLine).ToList()
            ' Remove first line
            lines.RemoveAt(0)

            If lines.Count > 0 Then
                ' Initialize a list of users sessions
                Dim sessions As List(Of SessionInfoModel) = New List(Of SessionInfoModel)()
                For Each line In lines
                    ' The first number standing alone between whitespace is taken as the ID.
                    ' Example: ">console  user1  1  Active" matches " 1 ", which trims to "1". The
                    ' "0" in "rdp-tcp#0" doesn't match because "#" isn't whitespace. A line
                    ' without such a number gets an empty ID.
                    Dim matchedSessionId As String = Regex.Match(line, "\s\d+\s").Value?.Trim()
                    ' Split By Session ID
                    Dim parts As String() = Regex.Split(line, "\s\d+\s")

                    ' Split the first part by spaces, we will get : USERNAME, SESSIONNAME
                    If parts.Length > 0 Then
                        Dim nameTokens As String() = parts(0).Trim().Split(" "c)
                        ' Get the last value of the list
                        ' Because if the username and sessionname were given, then we will have a list of two values.
                        ' But if the username is too long the console won't provide the session name, we only get one value.
                        Dim sessionUser As String = nameTokens.Where(Function(s) Not String.IsNullOrEmpty(s)).LastOrDefault()?.Trim()
                        ' A blank line still adds an entry, with Username Nothing and an empty
                        ' SessionID.
                        sessions.Add(New SessionInfoModel With {
                            .MachineName = Environment.MachineName,
                            .Username = sessionUser,
                            .SessionID = matchedSessionId
                        })
                    End If
                Next

                Return sessions
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Picks the first other listed session whose user matches the current Windows user name, then
    ''' asks Windows for the current session's child session. Example: the current session is 3 and
    ''' another session of the same user is 5. If the child of 3 is 5, then 3 is the parent and "3"
    ''' is returned; otherwise "5" is returned. Throws when the query yields no sessions or no other
    ''' session for this user.
    ''' </summary>
    Public Shared Function GetParentSessionIDForCurrentSession() As String
        Dim currentId As String = Process.GetCurrentProcess().SessionId.ToString()
        Dim BotSession As SessionInfoModel = Nothing

        Dim sessions As List(Of SessionInfoModel) = GetAllSessions()

        If sessions Is Nothing OrElse sessions.Count = 0 Then
            Logger.Write("Failed to find any sessions for user", LogMsgType.Error)
            Throw New Exception("Failed to find any sessions for user")
        End If

        Dim CurrentSession As SessionInfoModel = sessions.Where(Function(s) s.SessionID = currentId).FirstOrDefault()

        Dim otherInteractiveSessions = sessions.Where(Function(s) s.Username = Environment.UserName AndAlso s.SessionID <> currentId)

        If otherInteractiveSessions Is Nothing OrElse otherInteractiveSessions.Count = 0 Then
            Logger.Write("Failed to find other interactive sessions for user", LogMsgType.Error)
            Throw New Exception("Failed to find other interactive sessions for user")
        End If

        BotSession = otherInteractiveSessions.First

        Dim childSessionId As UInteger = UInteger.MaxValue

        If WTSGetChildSessionId(childSessionId) Then
            If BotSession.SessionID = childSessionId Then
                BotSession = CurrentSession
            End If
        End If

        Return BotSession.SessionID

    End Function

    Public Shared Function IsRunningInBotsession() As Boolean
        ' The User target reads the user's stored environment rather than this process's own copy,
        ' so a value that another process set for this user is seen.
        Dim parentSessionId As String = Environment.GetEnvironmentVariable("PARENTSESSIONID", EnvironmentVariableTarget.User)
        If String.IsNullOrEmpty(parentSessionId) Then
            Return False
        End If

        ' Returns True only when the variable names a listed session that has the same user as the
        ' current session but a different ID. Returns False when the query gives no list or when
        ' either session isn't found.
        Dim sessions As List(Of SessionInfoModel) = GetAllSessions()

        Dim BotSession = sessions?.Where(Function(s) s.SessionID = parentSessionId).FirstOrDefault()

        Dim CurrentSession As SessionInfoModel = sessions?.Where(Function(s) s.SessionID = Process.GetCurrentProcess.SessionId.ToString).FirstOrDefault()


        If BotSession IsNot Nothing AndAlso CurrentSession IsNot Nothing Then
            If CurrentSession.Username = BotSession.Username AndAlso CurrentSession.SessionID <> BotSession.SessionID Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Binding "Session:&lt;id&gt;!clsid:&lt;guid&gt;" activates the class in session &lt;id&gt;
    ''' and returns its class factory. CreateInstance then yields an IChildSession, whose
    ''' StartProgram launches exePath with params in that session. Any exception is swallowed and
    ''' gives False; True means StartProgram returned without error.
    ''' </summary>
    Public Shared Function StartProgramInSession(exePath As String, params As String, sessionID As String) As Boolean
        Dim result As Boolean = False

        'Create instance of sessionagent
        Dim pSessionAgent As IClassFactory = Nothing
        Dim pChildSession As IChildSession = Nothing

        Try
            Dim iid As Guid = GetType(IChildSession).GUID
            ' The ":D" format writes the GUID as hyphenated hex without braces.
            pSessionAgent = Marshal.BindToMoniker($"Session:{sessionID}!clsid:{CLSID_SESSIONAGENT:D}")

            If pSessionAgent IsNot Nothing Then
                Dim instance = New Object
                ' CreateInstance fills instance by reference, replacing the New Object
                ' placeholder.
                pSessionAgent.CreateInstance(Nothing, iid, instance)
                If instance IsNot Nothing Then
                    pChildSession = instance

                    ' Execute the program in the session.
                    pChildSession.StartProgram(exePath, params)
                    result = True
                End If
            End If
        Catch ex As Exception
        Finally
            ' Both COM references are released whatever happened. FinalReleaseComObject drops the
            ' wrapper's reference count to zero rather than by one.
            If (pSessionAgent IsNot Nothing) Then
                Marshal.FinalReleaseComObject(pSessionAgent)
                pSessionAgent = Nothing
            End If
            If (pChildSession IsNot Nothing) Then
                Marshal.FinalReleaseComObject(pChildSession)
                pChildSession = Nothing
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Declared as IUnknown-based, so calls are dispatched by vtable slot. CreateInstance and
    ''' LockServer must stay in this order, and no members may be inserted before them.
    ''' </summary>
    <ComImport()>
    <Guid("00000001-0000-0000-C000-000000000046")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IClassFactory
        <DispId(1)>
        Sub CreateInstance(
            <MarshalAs(UnmanagedType.Interface)> ByVal pUnkOuter As Object,
            ByRef riid As Guid,
            <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As [Object])

        Sub LockServer(fLock As Boolean)
    End Interface

End Class
