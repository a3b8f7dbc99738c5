''' <summary>
''' Runs one library's short example, picked by the first argument.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        ' With no arguments the selector is an empty string, which matches no case and prints
        ' usage.
        Select Case If(args.Length > 0, args(0), "")
            ' ElementAtOrDefault gives Nothing when no file name follows, so the logger's file
            ' name is left unchanged.
            Case "log" : LogExample.Run(args.ElementAtOrDefault(1))
            Case "design" : DesignExample.Run()
            Case "install" : InstallExample.Run(args(1))
            Case "schemas" : SchemasExample.Run(args.ElementAtOrDefault(1))
            Case "config" : ConfigExample.Run(args(1))
            Case Else
                Console.Error.WriteLine("usage: Examples.exe log [log-file-name] | design | install <instance-url> | schemas [log-file-name] | config <instance-url>")
                ' Exit code 2 means an unknown or missing example name.
                Return 2
        End Select
        Return 0
    End Function
End Module
