' Passes one text message between processes on the same machine over a one-way named pipe named by
' the constructor argument. RunServer waits for one client and returns everything it sends.
' RunClient connects within the timeout, writes the message and closes its end, which lets the
' server's read finish.
Imports System.IO
Imports System.IO.Pipes
Imports System.Threading

Public Class CallbackManager

    Private ReadOnly _name As String


    Public Sub New(name As String)
        Me.ClientConnectTimeoutSeconds = 1
        _name = name
    End Sub

    Public Sub RunClient(message As String)

        Using pipeClient As NamedPipeClientStream = New NamedPipeClientStream(".", _name, PipeDirection.Out)
            Try
                ' The timeout is in milliseconds: the default of 1 second gives 1000 ms, and a
                ' TimeoutException reaches the caller.
                pipeClient.Connect((Me.ClientConnectTimeoutSeconds * 1000))
            Catch ex As TimeoutException
                Throw ex
            End Try

            Using writer As StreamWriter = New StreamWriter(pipeClient) With {
                .AutoFlush = True
            }
                writer.Write(message)
            End Using
        End Using

    End Sub

    Public Function RunServer(Optional ByVal token As Nullable(Of CancellationToken) = Nothing) As String

        ' With no token this is CancellationToken.None, so the wait has no limit.
        Dim cancellation As CancellationToken = token.GetValueOrDefault()

        Using pipeServer As NamedPipeServerStream = New NamedPipeServerStream(_name, PipeDirection.In, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
            ' Blocks until one client connects, or throws OperationCanceledException once the token
            ' is cancelled. Each call serves a single message.
            pipeServer.WaitForConnectionAsync(cancellation).Wait(cancellation)

            Using reader As StreamReader = New StreamReader(pipeServer)
                Return reader.ReadToEnd()
            End Using
        End Using

    End Function


    Public Property ClientConnectTimeoutSeconds As Integer
End Class
