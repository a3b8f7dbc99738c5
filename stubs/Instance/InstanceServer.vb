' Plain stand-in for the remote instance (a server that commands robots), which cannot be had here: it
' serves what this product asks of an instance from a data folder, over HTTP on loopback only, for the
' tests, the example and runs. Start it as: Instance.exe <port> <data folder>
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Serves the data folder at http://127.0.0.1:port/:
''' GET /api/sn_rpa_fdn/getpluginsconfig      PluginsConfig.json as the plugin configuration
''' GET /api/SoftwareUpdate/CheckUpdate        updates/Plugins.json, the software update service's plugins
''' GET /api/SoftwareUpdate/SearchPlugin/key   those of them whose name, ID or description holds the key
''' GET /oauth_auth.do                         signs in at once: redirects to redirect_uri with a new code and the state
''' POST /oauth_token.do                       a token for that code (PKCE S256 checked) or for a refresh token
''' POST /oauth_revoke_token.do?token=         revokes an access or refresh token it issued (else 400)
''' POST /api/now/graphql                      graphql/NAME.json, NAME being the first word of the query that names a file
''' GET /api/now/attachment/ID/file            attachments/ID
''' GET /any/other/path                        the file at that path in the data folder (repository zips)
''' /api/now/ calls need an access token it issued and has not revoked (Authorization: Bearer), else 401.
''' Addresses in the data that are relative (RepositoryUrl, a plugin's Url) are served as addresses on
''' this stand-in.
''' </summary>
Public Class InstanceServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _dataFolder As String
    ' Issued codes (with their PKCE challenge), access tokens and refresh tokens.
    Private ReadOnly _codes As New ConcurrentDictionary(Of String, String)
    Private ReadOnly _accessTokens As New ConcurrentDictionary(Of String, Boolean)
    Private ReadOnly _refreshTokens As New ConcurrentDictionary(Of String, Boolean)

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
                    Case path = "/oauth_auth.do"
                        Dim code = Guid.NewGuid().ToString("N")
                        _codes(code) = request.QueryString("code_challenge")
                        context.Response.Redirect(request.QueryString("redirect_uri") & "?code=" & code & "&state=" & Uri.EscapeDataString(request.QueryString("state")))
                    Case path = "/oauth_token.do"
                        IssueToken(context, ReadForm(request))
                    Case path = "/oauth_revoke_token.do"
                        Dim token = request.QueryString("token")
                        context.Response.StatusCode = If(_accessTokens.TryRemove(token, Nothing) Or _refreshTokens.TryRemove(token, Nothing), 200, 400)
                    Case path.StartsWith("/api/now/") AndAlso Not _accessTokens.ContainsKey(If(request.Headers("Authorization"), "").Replace("Bearer ", ""))
                        context.Response.StatusCode = 401
                        Send(context, New JObject From {{"error", New JObject From {{"message", "User Not Authenticated"}}}}.ToString())
                    Case path = "/api/now/graphql"
                        Dim query = CStr(JObject.Parse(New StreamReader(request.InputStream).ReadToEnd())("query"))
                        Dim name = Regex.Matches(query, "\w+").Cast(Of Match)().FirstOrDefault(Function(m) File.Exists(GraphQLFile(m.Value)))
                        If name Is Nothing Then
                            Send(context, "{""errors"": [{""message"": ""No data for this query"", ""errorType"": ""ValidationError""}]}")
                        Else
                            Send(context, File.ReadAllText(GraphQLFile(name.Value)))
                        End If
                    Case path.StartsWith("/api/now/attachment/") AndAlso path.EndsWith("/file") AndAlso File.Exists(IO.Path.Combine(_dataFolder, "attachments", path.Split("/"c)(4)))
                        Send(context, File.ReadAllBytes(IO.Path.Combine(_dataFolder, "attachments", path.Split("/"c)(4))), "application/octet-stream")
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

    Private Function GraphQLFile(name As String) As String
        Return Path.Combine(_dataFolder, "graphql", name & ".json")
    End Function

    ''' <summary>
    ''' Answers the token endpoint: an authorization code it issued whose challenge is the S256 of the
    ''' code_verifier (each code once), or a refresh token it issued (each once), gets a new token.
    ''' </summary>
    Private Sub IssueToken(context As HttpListenerContext, form As Dictionary(Of String, String))
        Dim valid As Boolean
        If form("grant_type") = "refresh_token" Then
            valid = _refreshTokens.TryRemove(form("refresh_token"), Nothing)
        Else
            Dim challenge As String = Nothing
            valid = _codes.TryRemove(form("code"), challenge) AndAlso challenge = S256(form("code_verifier"))
        End If
        If Not valid Then
            context.Response.StatusCode = 400
            Send(context, New JObject From {{"error", "invalid_grant"}, {"error_description", "The code or refresh token is not valid."}}.ToString())
            Return
        End If
        Dim accessToken = Guid.NewGuid().ToString("N"), refreshToken = Guid.NewGuid().ToString("N")
        _accessTokens(accessToken) = True
        _refreshTokens(refreshToken) = True
        Send(context, New JObject From {{"access_token", accessToken}, {"refresh_token", refreshToken}, {"token_type", "Bearer"}, {"expires_in", 1800}}.ToString())
    End Sub

    Private Shared Function S256(verifier As String) As String
        Using sha = SHA256.Create()
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.ASCII.GetBytes(If(verifier, "")))).Replace("+", "-").Replace("/", "_").Replace("=", "")
        End Using
    End Function

    ''' <summary>
    ''' The form fields of a request body (name=value pairs joined by &amp;).
    ''' </summary>
    Private Shared Function ReadForm(request As HttpListenerRequest) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String) From {{"grant_type", ""}, {"code", ""}, {"code_verifier", ""}, {"refresh_token", ""}}
        For Each pair In New StreamReader(request.InputStream).ReadToEnd().Split("&"c).Where(Function(p) p.Contains("="))
            form(pair.Substring(0, pair.IndexOf("="c))) = Uri.UnescapeDataString(pair.Substring(pair.IndexOf("="c) + 1))
        Next
        Return form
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
