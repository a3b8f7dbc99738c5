''' <summary>
''' Represents the contract managed implemented class for COM Visible Session hooking client.com
''' </summary>
<Runtime.InteropServices.ComVisible(True)>
<Runtime.InteropServices.Guid("D3CE54A2-9C8D-4EA0-AB31-2A97970F469A")>
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IChildSession


    ''' <summary>
    ''' Hooks the session
    ''' </summary>
    ''' <param name="FileName">Fully qualified name of the executable to be started</param>
    ''' <param name="Arguments">Optional arguments to be passed</param>
    <Runtime.InteropServices.DispId(111222333)>
    Sub StartProgram(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
                     <Runtime.InteropServices.In> ByVal FileName As String,
                     <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
                     <Runtime.InteropServices.In> ByVal Arguments As String)

End Interface
