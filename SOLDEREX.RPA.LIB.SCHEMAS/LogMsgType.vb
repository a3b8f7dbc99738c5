''' <summary>
''' Represents the types of the logging events
''' </summary>
Public Enum LogMsgType
    ''' <summary>
    ''' Error is bracketed because it is a VB keyword. It is 0, the default.
    ''' </summary>
    [Error]
    [Exception]
    Warning
    Info
    Verbose
    ErrorImage
End Enum
