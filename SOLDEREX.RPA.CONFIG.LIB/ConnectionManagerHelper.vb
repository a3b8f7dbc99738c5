' Wraps a few Windows desktop operations: starting a program and returning its process id, finding
' the process that owns a window, killing a process, reading the user's default browser from the
' registry, and raising a window to the front. The window methods take integer handles and call
' user32 directly, and both front-raising routines first ask GetWindowState to read the window
' style before deciding whether to restore. Process ids travel as strings, converted implicitly to
' and from the integer Process.Id.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class ConnectionManagerHelper
    ''' <summary>
    ''' Mixes the window states that GetWindowState returns (0 to 3) with the show commands 5 and 9,
    ''' which are passed as nCmdShow to ShowWindow.
    ''' </summary>
    Enum WindowState
        UNKOWN = 0
        NORMAL = 1
        MINIMIZED = 2
        MAXIMIZED = 3
        SW_SHOW = 5
        SW_RESTORE = 9
    End Enum

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, _
    SetLastError:=True)> Public Shared Function SetForegroundWindow( _
    ByVal hwnd As Integer) As Integer
    End Function

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, _
SetLastError:=True)> Public Shared Function SetFocus( _
ByVal hwnd As Integer) As Integer
    End Function

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, _
   SetLastError:=True)> Public Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, _
  SetLastError:=True)> Public Shared Function SetActiveWindow( _
  ByVal hwnd As Integer) As Integer
    End Function

    <DllImport("user32", CharSet:=CharSet.Ansi, ExactSpelling:=True, _
SetLastError:=True)> Public Shared Function ShowWindow( _
ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    End Function

    <DllImport("user32", EntryPoint:="GetWindowLongA", CharSet:=CharSet.Ansi, ExactSpelling:=True, _
SetLastError:=True)> Public Shared Function GetWindowLong( _
ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    End Function

    ''' <summary>
    ''' Resolves the path through the shared Utilities helper, starts it with the given arguments,
    ''' and waits until its message loop is idle before returning the id as a string; disposing the
    ''' Process object only releases the handle, and the program keeps running.
    ''' </summary>
    Public Function StartNew(ByVal Filepath As String, Params As String) As String
        Dim resolvedPath = SOLDEREX.RPA.LIB.SCHEMAS.Utilities.ResolvePath(Filepath)
        Using p As New Process With {.StartInfo = New ProcessStartInfo With {.FileName = resolvedPath, .Arguments = Params}}
            p.Start()
            p.WaitForInputIdle()
            Return p.Id
        End Using
    End Function

    ''' <summary>
    ''' The thread id that the API returns is discarded; only the process id written into the ByRef
    ''' argument is returned, as a string.
    ''' </summary>
    Public Function GetWindowProcessID(ByVal WindowHandle As IntPtr) As String
        Dim processId As Integer = 0
        GetWindowThreadProcessId(WindowHandle, processId)
        Return processId
    End Function

    ''' <summary>
    ''' The string id is converted to Integer; GetProcessById throws if no process with that id is
    ''' running.
    ''' </summary>
    Public Sub Terminate(ByVal ProcessId As String)
        Using p As Process = Process.GetProcessById(ProcessId)
            p.Kill()
        End Using
    End Sub

    ''' <summary>
    ''' Falls back to "iexplore" when the UserChoice key or its Progid value is absent or nothing
    ''' matches; checks run in order on the lowercased ProgId, so "ChromeHTML" becomes "chromehtml",
    ''' contains "chrome" and yields "chrome".
    ''' </summary>
    Public Function GetDefaultBrowser() As String
        Dim defaultBrowser = "iexplore"
        Using regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\Shell\Associations\UrlAssociations\http\UserChoice")

            If regKey IsNot Nothing Then
                Dim progId = regKey.GetValue("Progid")
                If progId IsNot Nothing Then
                    If progId.ToString.ToLower.Contains("chrome") Then
                        defaultBrowser = "chrome"
                    ElseIf progId.ToString.ToLower.Contains("firefox") Then
                        defaultBrowser = "firefox"
                    ElseIf progId.ToString.ToLower.Contains("safari") Then
                        defaultBrowser = "safari"
                    ElseIf progId.ToString.ToLower.Contains("opera") Then
                        defaultBrowser = "opera"
                    ElseIf progId.ToString.ToLower.Contains("msedgehtm") Then
                        defaultBrowser = "msedge"
                    End If
                End If
            End If
        End Using
        Return defaultBrowser
    End Function

    ''' <summary>
    ''' Restores the window only when its style says minimized, then activates it, makes it
    ''' foreground and focuses it; a maximized or normal window keeps its size.
    ''' </summary>
    Public Sub BringWindowTop(ByVal hwnd As Integer)
        If ConnectionManagerHelper.GetWindowState(hwnd) = WindowState.MINIMIZED Then
            ShowWindow(hwnd, WindowState.SW_RESTORE)
        End If

        SetActiveWindow(hwnd)
        SetForegroundWindow(hwnd)
        SetFocus(hwnd)
    End Sub

    Public Shared Function GetWindowState(hwnd As Integer) As WindowState
        Dim state As WindowState

        ' The window style (GWL_STYLE, -16) carries WS_MINIMIZE (&H20000000) and WS_MAXIMIZE
        ' (&H1000000); 0 means the window could not be read.
        Dim windowStyle As Integer = GetWindowLong(hwnd, -16)

        ' Minimized is tested before maximized, so a style such as &H21000000 with both bits set
        ' reports MINIMIZED.
        If windowStyle = 0 Then
            state = WindowState.UNKOWN
        ElseIf (windowStyle And &H20000000) <> 0 Then
            state = WindowState.MINIMIZED
        ElseIf (windowStyle And &H1000000) <> 0 Then
            state = WindowState.MAXIMIZED
        Else
            state = WindowState.NORMAL
        End If
        Return state
    End Function

    ''' <summary>
    ''' Unlike BringWindowTop, this restores also when the state is unrecognised, and otherwise just
    ''' shows the window.
    ''' </summary>
    Public Sub BringWindowtoFront(hwnd As Integer)
        Dim state = ConnectionManagerHelper.GetWindowState(hwnd)
        If state = WindowState.UNKOWN OrElse state = WindowState.MINIMIZED Then
            ShowWindow(hwnd, WindowState.SW_RESTORE)
        Else
            ShowWindow(hwnd, WindowState.SW_SHOW)
        End If

        SetActiveWindow(hwnd)
        SetForegroundWindow(hwnd)
        SetFocus(hwnd)
    End Sub
End Class
