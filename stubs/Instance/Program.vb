''' <summary>
''' Runs the instance stand-in until the process is ended: Instance.exe port data-folder
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Instance.exe <port> <data folder>")
            Return 2
        End If
        Dim server As New InstanceServer(Integer.Parse(args(0)), IO.Path.GetFullPath(args(1)))
        Console.WriteLine("instance stand-in at " & server.BaseUrl & " serving " & IO.Path.GetFullPath(args(1)))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module
