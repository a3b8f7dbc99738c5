Imports System.IO
Imports SOLDEREX.COMMON.LOG
Imports Xunit

''' <summary>
''' Runs the installer-host stand-in in a child Mono process (in workDir, with MONO_REGISTRY_PATH set when registry
''' is given) with LOGSETTINGS.xml at Verbose, asserts that the run logged the expected entries and returns what it
''' added to the log files: each file is read from the length it had before the run.
''' </summary>
Module InstallerHostRunner
    ReadOnly Property BinDir As String = Path.GetDirectoryName(GetType(InstallerHostRunner).Assembly.Location)

    Function RunInstallerHost(workDir As String, registry As String, args As String(), ParamArray expected As String()) As String
        Dim settings = Path.Combine(Logger.LogsDirectory, Logger.SettingsFileName)
        Dim info As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName,
                                         """" & Path.Combine(BinDir, "InstallerHost.exe") & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = workDir}
        If registry IsNot Nothing Then info.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        Dim before = Directory.GetFiles(Logger.LogsDirectory, "*.log").ToDictionary(Function(f) f, Function(f) New FileInfo(f).Length)
        WriteLogSettings("Verbose")
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception($"installer host exited with {p.ExitCode}: {output}")
        End Using
        ' Log files are named by the second: let it pass, so that no later program logs into this run's file.
        Threading.Thread.Sleep(1000 - DateTime.Now.Millisecond)
        File.Delete(settings)
        Dim added = String.Concat(Directory.GetFiles(Logger.LogsDirectory, "*.log").Select(
            Function(f)
                Using reader As New StreamReader(f)
                    reader.BaseStream.Position = If(before.ContainsKey(f), before(f), 0)
                    Return reader.ReadToEnd()
                End Using
            End Function))
        For Each entry In expected
            Assert.Contains(entry, added)
        Next
        Return added
    End Function
End Module
