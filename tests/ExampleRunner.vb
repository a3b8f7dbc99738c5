Imports System.IO

''' <summary>
''' Runs the example program in a child Mono process (with this process's environment) and returns what it printed.
''' </summary>
Module ExampleRunner
    Function RunExample(ParamArray args As String()) As String
        Dim exe = Path.Combine(Path.GetDirectoryName(GetType(ExampleRunner).Assembly.Location), "Examples.exe")
        Dim info As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName,
                                         """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(info)
            Dim errors = p.StandardError.ReadToEndAsync()
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception($"example {String.Join(" ", args)} exited with {p.ExitCode}: {output}{errors.Result}")
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Writes LOGSETTINGS.xml for a child run. This process's two loggers read their own settings first: their first
    ''' read, on a pool thread, could otherwise lock or rewrite the file while a child reads it.
    ''' </summary>
    Sub WriteLogSettings(mode As String)
        Dim ownSettings = {CObj(SOLDEREX.COMMON.LOG.Logger.LogModeSettings), SOLDEREX.RPA.LIB.SCHEMAS.Logger.LogModeSettings}
        File.WriteAllText(Path.Combine(SOLDEREX.COMMON.LOG.Logger.LogsDirectory, SOLDEREX.COMMON.LOG.Logger.SettingsFileName), $"<LogSettings><LogMode>{mode}</LogMode></LogSettings>")
    End Sub

    ''' <summary>Runs a logging example and returns the log file it printed with that file's text, deleting the file.</summary>
    Function RunLogExample(ParamArray args As String()) As (File As String, Text As String)
        Dim logFile = RunExample(args).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).First(Function(l) l.StartsWith("log file: ")).Substring(10).Trim()
        Dim text = File.ReadAllText(logFile)
        File.Delete(logFile)
        Return (logFile, text)
    End Function
End Module
