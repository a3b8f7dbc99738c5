' Plain stand-in for the remote instance (a server that commands robots), which cannot be had here: it
' serves what this product asks of an instance from a data folder, over HTTP on loopback only, for the
' tests, the example and runs. Start it as: Instance.exe <port> <data folder>
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Serves the data folder at http://127.0.0.1:port/:
''' GET /api/sn_rpa_fdn/getpluginsconfig      PluginsConfig.json as the plugin configuration
''' GET /api/SoftwareUpdate/CheckUpdate        updates/Plugins.json, the software update service's plugins
''' GET /api/SoftwareUpdate/SearchPlugin/key   those of them whose name, ID or description holds the key
''' GET /any/other/path                        the file at that path in the data folder (repository zips)
''' Addresses in the data that are relative (RepositoryUrl, a plugin's Url) are served as addresses on
''' this stand-in.
''' </summary>
Public Class InstanceServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _dataFolder As String

    Public ReadOnly Property BaseUrl As String

    Public Sub New(port As Integer, dataFolder As String)
        _dataFolder = dataFolder
        BaseUrl = "http://127.0.0.1:" & port
        _listener.Prefixes.Add(BaseUrl & "/")
        _listener.Start()
        Call New Thread(AddressOf Listen) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Listen()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch
                Return ' the listener was closed
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Dispatch(context))
        End While
    End Sub

    ''' <summary>
    ''' The one request dispatcher: picks the reply by the request's path.
    ''' </summary>
    Private Sub Dispatch(context As HttpListenerContext)
        Dim request = context.Request
        Dim path = Uri.UnescapeDataString(request.Url.AbsolutePath)
        Try
            Try
                Select Case True
                    Case path = "/api/sn_rpa_fdn/getpluginsconfig"
                        Dim config = JObject.Parse(File.ReadAllText(IO.Path.Combine(_dataFolder, "PluginsConfig.json")))
                        Resolve(config, "RepositoryUrl", request.Url)
                        Dim result = New JObject From {{"data", config}, {"errors", New JArray}}.ToString()
                        Send(context, New JObject From {{"result", Convert.ToBase64String(Encoding.UTF8.GetBytes(result))}}.ToString())
                    Case path = "/api/SoftwareUpdate/CheckUpdate"
                        Send(context, UpdatePlugins(request.Url, "").ToString())
                    Case path.StartsWith("/api/SoftwareUpdate/SearchPlugin/")
                        Send(context, UpdatePlugins(request.Url, path.Substring("/api/SoftwareUpdate/SearchPlugin/".Length)).ToString())
                    Case File.Exists(IO.Path.Combine(_dataFolder, path.TrimStart("/"c)))
                        Send(context, File.ReadAllBytes(IO.Path.Combine(_dataFolder, path.TrimStart("/"c))), "application/zip")
                    Case Else
                        context.Response.StatusCode = 404
                End Select
            Catch ex As Exception
                ' Answered the way the instance answers a failed request.
                context.Response.StatusCode = 500
                Send(context, New JObject From {{"error", New JObject From {{"message", ex.Message}}}}.ToString())
            End Try
            context.Response.Close()
        Catch
            ' The client went away while the reply was being sent.
            context.Response.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' The update service's plugins whose name, ID or description holds the key ("" for all).
    ''' </summary>
    Private Function UpdatePlugins(requestUrl As Uri, key As String) As JArray
        Dim plugins = JArray.Parse(File.ReadAllText(Path.Combine(_dataFolder, "updates", "Plugins.json")))
        Dim found As New JArray
        For Each plugin As JObject In plugins
            If {"Name", "ID", "Description"}.Any(Function(name) If(CStr(plugin(name)), "").IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0) Then
                Resolve(plugin, "Url", requestUrl)
                found.Add(plugin)
            End If
        Next
        Return found
    End Function

    Private Shared Sub Resolve(item As JObject, name As String, requestUrl As Uri)
        If item(name) IsNot Nothing Then item(name) = New Uri(requestUrl, CStr(item(name))).AbsoluteUri
    End Sub

    Private Shared Sub Send(context As HttpListenerContext, json As String)
        Send(context, Encoding.UTF8.GetBytes(json), "application/json")
    End Sub

    Private Shared Sub Send(context As HttpListenerContext, body As Byte(), contentType As String)
        context.Response.ContentType = contentType
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
