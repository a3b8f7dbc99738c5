Imports SOLDEREX.COMMON.LOG

''' <summary>
''' Turns on Windows child sessions, which the bot session runs in, when they are off.
''' </summary>
Module ChildSessionHelper

    ''' <summary>
    ''' The setup parameters are taken for the call's form; enabling needs none of them. Without
    ''' Wtsapi32 the P/Invoke throws, which the caller's Try handles.
    ''' </summary>
    Public Sub RegisterAndEnableChildSession(params As Dictionary(Of String, String))
        Dim isEnabled As Boolean
        If WTSIsChildSessionsEnabled(isEnabled) AndAlso isEnabled Then
            Logger.Write("Child sessions are already enabled")
        ElseIf WTSEnableChildSessions(True) Then
            Logger.Write("Enabled child sessions")
        Else
            Logger.Write("Failed to enable child sessions", LogMsgType.Error)
        End If
    End Sub

End Module
