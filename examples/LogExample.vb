Imports System.IO
Imports SOLDEREX.COMMON.LOG

''' <summary>
''' 008: writes an entry at each level, into the given file of the logs folder if one is named, and
''' prints the log file with the entries that LOGSETTINGS.xml let through.
''' </summary>
Module LogExample
    Sub Run(logFileName As String)
        If logFileName IsNot Nothing Then Logger.LogFileName = logFileName
        For Each level As LogMsgType In [Enum].GetValues(GetType(LogMsgType))
            Logger.Write("example entry at " & level.ToString(), level)
        Next
        Logger.Write(New InvalidOperationException("outer", New ArgumentException("inner")), "example exception: ")
        PrintLogWhenWritten(Function() Logger.LogsDirectory & "\" & Logger.LogFileName)
    End Sub

    ''' <summary>
    ''' Loggers write on thread-pool threads: waits until the log file stops growing, then prints its path and entries.
    ''' </summary>
    Sub PrintLogWhenWritten(logPath As Func(Of String))
        Dim path = "", lastLength As Long = -1, stable = 0
        For i = 1 To 100
            Threading.Thread.Sleep(100)
            path = logPath()
            Dim length = If(File.Exists(path), New FileInfo(path).Length, 0)
            stable = If(length > 0 AndAlso length = lastLength, stable + 1, 0)
            lastLength = length
            If stable >= 5 Then Exit For
        Next
        Console.WriteLine("log file: " & path)
        For Each line In File.ReadAllLines(path).Where(Function(l) l.StartsWith("<E "))
            Console.WriteLine(line)
        Next
    End Sub
End Module
