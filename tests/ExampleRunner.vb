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
End Module
