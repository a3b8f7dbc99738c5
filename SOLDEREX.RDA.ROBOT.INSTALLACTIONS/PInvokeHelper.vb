' Declares Win32 interop for the robot install actions. Rect and its two helpers copy a RECT to
' and from the unmanaged memory that an lParam points to. The user32 imports and private constants
' cover sending window messages and releasing mouse capture. The Wtsapi32 imports query, enable
' and look up child sessions and log sessions off.
Imports System.Runtime.InteropServices

Module PInvokeHelper

    ''' <summary>
    ''' Sequential layout keeps the four Integer fields in the same order as the Win32 RECT, so
    ''' pointer copies line up field for field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure Rect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' A zero handle is the WTS value for the local server.
    ''' </summary>
    Public ReadOnly WTS_CURRENT_SERVER_HANDLE As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' All bits set is the value used here to mean that no valid session id was found.
    ''' </summary>
    Public Const INVALID_SESSION_ID As UInteger = &HFFFFFFFFUI

    ''' <summary>
    ''' Consts declared without a modifier in a Module are private, so only this module can use
    ''' them.
    ''' </summary>
    Const WS_CAPTION As Integer = &HC00000 ' WS_BORDER Or WS_DLGFRAME
    Const WS_SIZEBOX As Integer = &H40000
    ''' <summary>
    ''' Sending WM_NCLBUTTONDOWN with HT_CAPTION makes Windows treat a click as a press on the title
    ''' bar, which starts a window drag.
    ''' </summary>
    Const WM_NCLBUTTONDOWN As Integer = &HA1
    Const HT_CAPTION As Integer = 2
    ''' <summary>
    ''' The WM_SIZING lParam points to the RECT being dragged, and wParam holds a WMSZ edge code
    ''' such as 1 for left or 6 for bottom.
    ''' </summary>
    Const WM_SIZING As Integer = &H214
    Const WMSZ_LEFT As Integer = 1
    Const WMSZ_RIGHT As Integer = 2
    Const WMSZ_TOP As Integer = 3
    Const WMSZ_BOTTOM As Integer = 6


    Public Function RectFromLParam(ByVal lParam As IntPtr) As Rect
        ' PtrToStructure returns a boxed copy, so changes to the returned Rect do not reach the
        ' unmanaged memory until RectToLParam writes them back.
        Dim ret = Marshal.PtrToStructure(lParam, GetType(Rect))
        ' Returning Nothing from a function typed as a structure yields a Rect whose fields are
        ' all zero, not a null.
        If ret Is Nothing Then Return Nothing
        Return DirectCast(ret, Rect)
    End Function

    Public Sub RectToLParam(ByVal rc As Rect, ByVal lParam As IntPtr)
        ' Passing True releases the old contents at the pointer first; Rect has only integers, so
        ' nothing is freed.
        Marshal.StructureToPtr(rc, lParam, True)
    End Sub

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Public Function ReleaseCapture() As Boolean
    End Function


#Region "Wtssession Disconnect"
    ''' <summary>
    ''' The Boolean result reports whether the call succeeded, while isEnabled receives the actual
    ''' setting.
    ''' </summary>
    <DllImport("Wtsapi32.dll", EntryPoint:="WTSIsChildSessionsEnabled")>
    Public Function WTSIsChildSessionsEnabled(<Out> ByRef isEnabled As Boolean) As Boolean
    End Function

    <DllImport("Wtsapi32.dll", EntryPoint:="WTSEnableChildSessions")>
    Public Function WTSEnableChildSessions(Enable As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' SessionId receives the child session id of the caller's session.
    ''' </summary>
    <DllImport("Wtsapi32.dll", EntryPoint:="WTSGetChildSessionId")>
    Public Function WTSGetChildSessionId(<Out> ByRef SessionId As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error read the failure code, and bWait True blocks
    ''' until the logoff finishes.
    ''' </summary>
    <DllImport("Wtsapi32.dll", EntryPoint:="WTSLogoffSession", SetLastError:=True)>
    Public Function WTSLogoffSession(hServer As IntPtr, SessionId As UInteger, bWait As Boolean) As Boolean
    End Function


#End Region
End Module
