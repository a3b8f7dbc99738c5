' Plain stand-in for the Windows "Microsoft Internet Controls" COM types (not to be had here): only what
' 007's OrchestratorAuthControl calls to set the embedded browser's zoom. Nothing implements it here, so
' the control's cast of the browser to it fails and the zoom is left as it is (the control logs that).

''' <summary>
''' The browser's command interface: ExecWB runs one OLE command on the page.
''' </summary>
Public Interface InternetExplorer
    Sub ExecWB(cmdID As OLECMDID, cmdexecopt As OLECMDEXECOPT, Optional ByRef pvaIn As Object = Nothing, Optional ByRef pvaOut As Object = Nothing)
End Interface

Public Enum OLECMDID
    OLECMDID_OPTICAL_ZOOM = 63
End Enum

Public Enum OLECMDEXECOPT
    OLECMDEXECOPT_DONTPROMPTUSER = 2
End Enum
