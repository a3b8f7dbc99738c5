Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Web
Imports Instance
Imports Newtonsoft.Json.Linq
Imports SOLDEREX.RPA.CONFIG.LIB
Imports Xunit
Imports Orchestrator = SOLDEREX.RPA.LIB.SCHEMAS.Orchestrator

''' <summary>
''' 007 against the instance stand-in serving a copy of the sample data; each test starts with no saved
''' configuration.
''' </summary>
Public Class ConfigTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own randomly named temp folder, because xUnit builds a new class instance
    ''' per test. The constructor copies the sample replies into it, and Answer overwrites them, so
    ''' one test's changes never reach another's server.
    ''' </summary>
    Private ReadOnly Data As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Server As InstanceServer
    ' Under Mono, System.Web's first use (the sign-in code's HttpUtility) puts its own configuration system in
    ' place of the test AppDomain's, which then reads no appSettings (other tests read them): it is put back.
    Private Shared ReadOnly ConfigSystem As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
    ''' <summary>
    ''' Captured when the test instance is built, before any sign-in code has run, so that Dispose
    ''' can put back this exact object. If the field lookup found nothing, this is Nothing and
    ''' Dispose restores nothing.
    ''' </summary>
    Private ReadOnly _configSystem As Object = ConfigSystem?.GetValue(Nothing)

    Public Sub New()
        ' Finds the sample data four folders above the test output folder.
        ' InstallExampleInstallsTheSampleData finds the same folder the same way.
        Dim sample = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "Instance", "data"))
        ' Only these two subfolders are copied. CreateDirectory returns the existing folder on
        ' later files, so creating it inside the loop costs nothing extra.
        For Each folder In {"graphql", "attachments"}
            For Each source In Directory.GetFiles(Path.Combine(sample, folder))
                File.Copy(source, Path.Combine(Directory.CreateDirectory(Path.Combine(Data, folder)).FullName, Path.GetFileName(source)))
            Next
        Next
        ' Binding to port 0 makes the OS pick a free loopback port. The listener is stopped again
        ' so that InstanceServer can bind that same number.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Server = New InstanceServer(port, Data)
        ' Removes any saved global.config so that every test starts from defaults, as the class
        ' summary requires.
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DorviLioRPA", "global.config"))
        ' The result is dropped. The call only clears the cached configuration, so the next
        ' GlobalConfiguration.Current reads the now-missing file.
        Reloaded()
    End Sub

    ''' <summary>
    ''' The server is stopped first. Then the configuration system captured at construction is put
    ''' back for the tests that follow.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        ConfigSystem?.SetValue(Nothing, _configSystem)
    End Sub

    ''' <summary>
    ''' GlobalConfiguration.Current read afresh from global.config.
    ''' </summary>
    Private Shared Function Reloaded() As GlobalConfiguration
        ' Clearing the private shared cache field makes the next Current rebuild itself from disk.
        ' If that field were renamed, GetField would return Nothing and this line would throw.
        GetType(GlobalConfiguration).GetField("_this", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Return GlobalConfiguration.Current
    End Function

    ''' <summary>
    ''' The callback address the stand-in's sign-in page redirects to for this auth URL.
    ''' </summary>
    Private Shared Function Authorize(authUrl As String) As Uri
        ' WebRequest.Create returns a WebRequest, and this assignment narrows it to HttpWebRequest
        ' without a cast. That relies on the project's relaxed type checking.
        Dim request As HttpWebRequest = WebRequest.Create(authUrl)
        ' The redirect is not followed, because what matters is the callback URL itself: its code
        ' and state go straight to OnAuthCallback.
        request.AllowAutoRedirect = False
        Using response = request.GetResponse()
            ' A reply without a Location header gives Nothing here, and New Uri then throws.
            Return New Uri(response.Headers("Location"))
        End Using
    End Function

    ''' <summary>
    ''' Adds and selects a profile for the stand-in and signs in to it, keeping the token where the auth
    ''' control keeps it (the profile and Orchestrator.Current).
    ''' </summary>
    Private Function SignIn() As OrchestratorProfile
        ' A new GUID gives each profile a unique ID, even when a test signs in twice against the
        ' same server.
        Dim profile As New OrchestratorProfile With {.ID = Guid.NewGuid().ToString(), .Name = "stand-in", .Url = Server.BaseUrl}
        GlobalConfiguration.Current.OrchestratorProfiles.Add(profile)
        GlobalConfiguration.Current.SelectedOrchestratorProfile = profile
        ' This is the whole sign-in path. GetAuthenticalUrl builds the auth URL and records the
        ' state and PKCE values that OnAuthCallback later checks. Authorize gets the redirect that
        ' carries the code, and OnAuthCallback exchanges that code for a token.
        profile.AuthToken = OrchestratorAPIClient.OnAuthCallback(Authorize(OrchestratorAPIClient.GetAuthenticalUrl(profile.Url)))
        ' The two token types name their members differently, so they are kept in step by hand.
        ' RefreshesAnExpiredToken checks that a refresh writes the new access_token back here.
        Orchestrator.Current.AuthToken = New SOLDEREX.RPA.LIB.SCHEMAS.OrchAuthToken With {.access_token = profile.AuthToken.AccessToken, .refresh_token = profile.AuthToken.RefreshToken}
        Orchestrator.Current.URL = profile.Url
        Return profile
    End Function

    ''' <summary>
    ''' Replaces the canned reply for one GraphQL query by name. For example, "getDomains" writes
    ''' graphql/getDomains.json in this test's own data copy.
    ''' </summary>
    Private Sub Answer(query As String, json As String)
        File.WriteAllText(Path.Combine(Data, "graphql", query & ".json"), json)
    End Sub

    <Fact>
    Public Sub ProfilesAreSavedAndLoadedBack()
        Dim config = GlobalConfiguration.Current
        ' The URL has spaces at both ends. CurrentHostUrl later returns it trimmed, which shows
        ' the spaces are stripped on the way out.
        Dim first As New OrchestratorProfile With {.ID = "1", .Name = "first", .Url = " https://first.example ", .IsDefaultProfile = True}
        Dim second As New OrchestratorProfile With {.ID = "2", .Name = "second", .Url = "https://second.example", .AuthToken = New OrchestratorAuthToken With {.AccessToken = "a"}}
        second.Domains.Add(New DomainModel With {.ID = "d1", .Name = "one"})
        second.Domains.Add(New DomainModel With {.ID = "d2", .Name = "two"})
        ' This is a separate object that shares only its ID and name with the second domain. After
        ' reloading, Assert.Same shows the selection is resolved to the instance inside Domains.
        second.SelectedDomainProfile = New DomainModel With {.ID = "d2", .Name = "two"}
        config.OrchestratorProfiles.Add(first)
        config.OrchestratorProfiles.Add(second)
        config.SelectedOrchestratorProfile = second
        Assert.Equal({False, True}, {first.IsValid(), second.IsValid()})
        config.Save()

        ' Everything after this reads a fresh object loaded from global.config. It therefore
        ' checks what survived the save, not the objects built above.
        config = Reloaded()
        Dim loaded = config.SelectedOrchestratorProfile
        Assert.Equal("2", loaded.ID)
        Assert.Same(loaded.Domains(1), loaded.SelectedDomainProfile)
        ' The token was set before saving but comes back Null, so tokens are not written to
        ' global.config. That is also why no authenticated profile is found next.
        Assert.Null(loaded.AuthToken)
        Assert.False(GlobalConfiguration.CheckCurrentAuthenticatedProfile())
        Assert.True(GlobalConfiguration.HasDefaultProfile)
        ' A default profile takes precedence over the selected one, and its URL comes back
        ' trimmed.
        Assert.Equal("https://first.example", GlobalConfiguration.CurrentHostUrl)
        ' Changing the loaded profile in memory is enough. HasDefaultProfile and CurrentHostUrl
        ' both follow at once, falling back to the selected second profile without a save.
        config.OrchestratorProfiles(0).IsDefaultProfile = False
        Assert.False(GlobalConfiguration.HasDefaultProfile)
        Assert.Equal("https://second.example", GlobalConfiguration.CurrentHostUrl)
    End Sub

    ''' <summary>
    ''' The remove command's handler holds the confirmation prompt (a WPF MessageBox), so Mono cannot compile
    ''' it: that command is followed through the code only.
    ''' </summary>
    <Fact>
    Public Sub ViewModelCommandsAddAndEditProfiles()
        Dim model = ConnectionManagerViewModel.Current
        ' Adding starts from a fresh profile whose ID parses as a GUID and which is already marked
        ' selected.
        model.AddProfileCmd.Execute(Nothing)
        Assert.Equal(ConnectionManagerStates.AddProfile, model.ConnectionManagerState)
        Assert.True(Guid.TryParse(model.AddOrEditOrchestratorProfile.ID, Nothing))
        Assert.True(model.AddOrEditOrchestratorProfile.IsSelected)

        Dim profile As New OrchestratorProfile With {.ID = "1", .Name = "one", .Url = "https://one.example", .UseExternalBrowser = True}
        ' Editing works on a copy (NotSame) that carries the ID, Name, Url and UseExternalBrowser
        ' values over.
        model.EditProfileCmd.Execute(profile)
        Assert.Equal(ConnectionManagerStates.EditProfile, model.ConnectionManagerState)
        Dim edited = model.AddOrEditOrchestratorProfile
        Assert.NotSame(profile, edited)
        Assert.Equal({"1", "one", "https://one.example"}, {edited.ID, edited.Name, edited.Url})
        Assert.True(edited.UseExternalBrowser)
    End Sub

    <Fact>
    Public Sub SignsInWithStateAndPkce()
        ' The two modes differ only in redirect_uri. The external-browser URL uses RedirectUrl,
        ' and the in-built one uses RedirectInBuiltBrowserUrl.
        Dim externalUrl = OrchestratorAPIClient.GetAuthenticalUrl(Server.BaseUrl, True)
        Assert.Equal(OrchestratorAPIClient.RedirectUrl, HttpUtility.ParseQueryString(New Uri(externalUrl).Query)("redirect_uri"))
        Dim authUrl = OrchestratorAPIClient.GetAuthenticalUrl(Server.BaseUrl)
        Assert.StartsWith(Server.BaseUrl & "/oauth_auth.do?", authUrl)
        Dim query = HttpUtility.ParseQueryString(New Uri(authUrl).Query)
        Assert.Equal({"code", "S256", OrchestratorAPIClient.RedirectInBuiltBrowserUrl}, {query("response_type"), query("code_challenge_method"), query("redirect_uri")})
        ' A SHA-256 digest is 32 bytes. Base64url without padding turns 256 bits into ceil(256/6)
        ' = 43 characters, as the S256 method requires.
        Assert.Equal(43, query("code_challenge").Length)

        ' A new sign-in replaces the state, so the earlier callback is refused.
        Dim earlier = Authorize(authUrl)
        Dim currentUrl = OrchestratorAPIClient.GetAuthenticalUrl(Server.BaseUrl)
        Assert.Equal("Received invalid state.", Assert.Throws(Of Exception)(Function() OrchestratorAPIClient.OnAuthCallback(earlier)).Message)
        ' The callback is built by hand with the current state. This gets past the state check, so
        ' each following case fails at a later step: the error parameter's value becomes the
        ' message, a missing code is refused, and an unknown code returns the token endpoint's
        ' invalid_grant reply.
        Dim callback = OrchestratorAPIClient.RedirectInBuiltBrowserUrl & "?state=" & HttpUtility.ParseQueryString(New Uri(currentUrl).Query)("state")
        Assert.Equal("access_denied", Assert.Throws(Of Exception)(Function() OrchestratorAPIClient.OnAuthCallback(New Uri(callback & "&error=access_denied"))).Message)
        Assert.Equal("Received invalid code.", Assert.Throws(Of Exception)(Function() OrchestratorAPIClient.OnAuthCallback(New Uri(callback))).Message)
        Assert.StartsWith("invalid_grant", Assert.Throws(Of Exception)(Function() OrchestratorAPIClient.OnAuthCallback(New Uri(callback & "&code=unknown"))).Message)
        ' A callback for another host is not treated as this sign-in's reply. It gives Nothing
        ' rather than an exception.
        Assert.Null(OrchestratorAPIClient.OnAuthCallback(New Uri("https://elsewhere.example/?state=x&code=y")))

        ' The stand-in gives a token only when the verifier hashes to the challenge sent.
        Dim token = OrchestratorAPIClient.OnAuthCallback(Authorize(currentUrl))
        Assert.False(String.IsNullOrEmpty(token.AccessToken))
        Assert.False(token.IsExpired())
        ' An issue time with a zone marker is read as UTC, also on a machine outside UTC.
        Dim zone = Environment.GetEnvironmentVariable("TZ")
        ' TimeZoneInfo caches the local zone, so the cache is cleared after changing TZ for the
        ' new zone to take effect.
        Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo") : TimeZoneInfo.ClearCachedData()
        Try
            ' The "o" format ends a UTC time with Z, which is the zone marker being tested.
            token.IssuedTimeUtc = DateTime.UtcNow.AddHours(-1).ToString("o")
            Assert.True(token.IsExpired())
        Finally
            ' Restores the previous TZ, which may be Nothing and then removes the variable. The
            ' cache is cleared again so later tests see the machine's own zone.
            Environment.SetEnvironmentVariable("TZ", zone) : TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub RefreshesAnExpiredToken()
        Dim profile = SignIn()
        Dim first = profile.AuthToken.AccessToken
        ' Moving the issue time an hour back makes the token expired, so GetAccessToken takes the
        ' refresh path instead of returning the stored token. Plain ToString writes no zone
        ' marker.
        profile.AuthToken.IssuedTimeUtc = DateTime.UtcNow.AddHours(-1).ToString()
        Dim refreshed = OrchestratorAPIClient.GetAccessToken()
        Assert.NotEqual(first, refreshed)
        Assert.Equal(refreshed, Orchestrator.Current.AuthToken.access_token)
        Assert.Equal(Server.BaseUrl, Orchestrator.Current.URL)
        ' IsType is used because GetCurrentUser can also return Nothing or a collection of errors,
        ' as other tests show.
        Assert.IsType(Of OrchestratorAPIClient.User)(OrchestratorAPIClient.GetCurrentUser())

        ' A refresh token the instance does not know ends the session.
        profile.AuthToken.RefreshToken = "not-issued"
        profile.AuthToken.IssuedTimeUtc = DateTime.UtcNow.AddHours(-1).ToString()
        ' The refresh is refused, and GetAccessToken throws and drops the token from both stores,
        ' as the two checks below show.
        Assert.Contains("session has expired", Assert.Throws(Of Exception)(Function() OrchestratorAPIClient.GetAccessToken()).Message)
        Assert.Null(profile.AuthToken)
        Assert.Null(Orchestrator.Current.AuthToken)
    End Sub

    ''' <summary>
    ''' Both revocations close their replies, so signing in again to the same instance still gets a connection.
    ''' </summary>
    <Fact>
    Public Sub RevokesTheSessionsTokens()
        SignIn()
        ' After revoking, no token is left, so GetCurrentUser gives Nothing.
        Assert.True(OrchestratorAPIClient.RevokeAuthenticationTokens())
        Assert.Null(OrchestratorAPIClient.GetCurrentUser())
        ' A second profile for the same server is added and signed in. Getting a user here shows
        ' the connection still works after revocation.
        SignIn()
        Assert.IsType(Of OrchestratorAPIClient.User)(OrchestratorAPIClient.GetCurrentUser())
    End Sub

    <Fact>
    Public Sub CallbackManagerHandsTheCallbackToTheWaitingSignIn()
        ' A fresh name per test keeps this server apart from any other waiting sign-in. The name
        ' also serves as the state in the callback URL.
        Dim name = Guid.NewGuid().ToString("N")
        Dim waiting = Task.Run(Function() New CallbackManager(name).RunServer())
        ' Gives RunServer time to start listening. A client with no server waiting throws
        ' TimeoutException, as the next check shows.
        Threading.Thread.Sleep(200)
        Call New CallbackManager(name).RunClient("snrpa://callback?code=c&state=" & name)
        ' The five-second bound makes a lost hand-off fail the test instead of hanging it.
        Assert.True(waiting.Wait(5000))
        Assert.Equal("snrpa://callback?code=c&state=" & name, waiting.Result)
        ' With no sign-in waiting, the host's start gets the TimeoutException it catches.
        Assert.Throws(Of TimeoutException)(Sub() Call New CallbackManager(Guid.NewGuid().ToString("N")).RunClient("x"))
        ' A cancelled sign-in stops waiting.
        Dim cancelled = Task.Run(Function() New CallbackManager(Guid.NewGuid().ToString("N")).RunServer(New Threading.CancellationTokenSource(200).Token))
        ' Task.Wait wraps the failure in AggregateException. The inner exception may be
        ' OperationCanceledException or a subclass such as TaskCanceledException, hence
        ' IsAssignableFrom.
        Assert.IsAssignableFrom(Of OperationCanceledException)(Assert.Throws(Of AggregateException)(Function() cancelled.Wait(5000)).InnerException)
    End Sub

    <Fact>
    Public Sub DomainsGetAGlobalEntryAndAreSorted()
        Dim profile = SignIn()
        Dim domains As ObservableCollection(Of DomainModel) = OrchestratorAPIClient.GetDomains(profile.AuthToken)
        ' Ordinal order would put lowercase "global" after "Sales", because 'g' sorts after 'S'.
        ' Its place between Engineering and Sales shows the sort ignores case, and that the client
        ' inserts the global entry itself.
        Assert.Equal({"Engineering", "global", "Sales"}, domains.Select(Function(d) d.Name))
        Assert.Equal("global", domains(1).ID)
        ' A profile signing in is asked with its own token, whichever profile is selected.
        GlobalConfiguration.Current.SelectedOrchestratorProfile = Nothing
        ' The token is passed in explicitly, so the count stays at three with no selected profile.
        Assert.Equal(3, OrchestratorAPIClient.GetDomains(profile.AuthToken).Count)
        Answer("getDomains", "{""data"": {""GlideRecord_Query"": {""getDomains"": {""_results"": []}}}}")
        ' An empty result gives an empty list, so no global entry is added when the server returns
        ' no domains.
        Assert.Empty(OrchestratorAPIClient.GetDomains(profile.AuthToken))
        Answer("getDomains", "{""errors"": [{""message"": ""denied"", ""errorType"": ""Access""}]}")
        Assert.Empty(OrchestratorAPIClient.GetDomains(profile.AuthToken))
        ' With no instance address no request is sent.
        OrchestratorAPIClient.BaseURL = Nothing
        ' BaseURL is shared state. Clearing it makes GetDomains return an empty list before
        ' sending anything.
        Assert.Empty(OrchestratorAPIClient.GetDomains(profile.AuthToken))
    End Sub

    <Fact>
    Public Sub ProxyPasswordIsProtectedAndTheProxyInstalled()
        Dim proxy = GlobalConfiguration.Current.Proxy
        proxy.Address = "http://127.0.0.1:3128"
        proxy.Username = "user"
        proxy.SecurePassword = New NetworkCredential("", "secret").SecurePassword
        GlobalConfiguration.Current.Save()
        Dim saved = File.ReadAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DorviLioRPA", "global.config"))
        ' Only the protected form is written to global.config. The plain password never appears in
        ' the file.
        Assert.DoesNotContain("secret", saved)
        Assert.Contains(proxy.ProtectedPassword, saved)

        proxy = Reloaded().Proxy
        ' The reloaded settings turn the protected form back into the original password.
        Assert.Equal("secret", New NetworkCredential("", proxy.SecurePassword).Password)
        ' SetProxy replaces the process-wide default proxy. The earlier one is restored in
        ' Finally, so other tests' requests do not go through the proxy address.
        Dim before = WebRequest.DefaultWebProxy
        Try
            proxy.SetProxy()
            Dim installed = Assert.IsType(Of WebProxy)(WebRequest.DefaultWebProxy)
            Assert.Equal(New Uri("http://127.0.0.1:3128"), installed.Address)
            Dim credential = Assert.IsType(Of NetworkCredential)(installed.Credentials)
            Assert.Equal({"user", "secret"}, {credential.UserName, credential.Password})
        Finally
            WebRequest.DefaultWebProxy = before
        End Try
        ' Nothing clears the stored password.
        proxy.SecurePassword = Nothing
        Assert.Null(proxy.SecurePassword)
    End Sub

    <Fact>
    Public Sub QueriesTheInstance()
        SignIn()
        Dim user As OrchestratorAPIClient.User = OrchestratorAPIClient.GetCurrentUser()
        Assert.Equal("rpa.developer", user.UserId)
        Assert.Contains(OrchestratorAPIClient.SNDeveloperRole, user.Roles)
        ' Every reply here comes from the sample graphql files copied in by the constructor.
        Assert.Equal("Invoice intake", OrchestratorAPIClient.GetProcesses()(0)("name").ToString())
        Assert.Equal("Robot 1", OrchestratorAPIClient.GetRobots("p1")(0)("name").ToString())
        Dim packages As ObservableCollection(Of Package) = OrchestratorAPIClient.GetPackages()
        Assert.Equal({"Invoices", "RPA", "1"}, {packages(0).Name, packages(0).PackageType, packages(0).PackageTypeValue})
        Assert.Equal("1.0", OrchestratorAPIClient.GetPackages(includeVersionsData:=True)(0)("versions")(0)("version").ToString())
        Dim attachment = "9f1b3d5f7a9c4e1b3d5f7a9c1e3b5d7f"
        ' Passing "" as the second argument gives the same versions as leaving it out.
        For Each versions As ObservableCollection(Of PackageVersion) In {OrchestratorAPIClient.GetPackageVersions(packages(0).ID), OrchestratorAPIClient.GetPackageVersions(packages(0).ID, "")}
            Assert.Equal({"1.0", "First version", "rpa.developer", attachment}, {versions(0).Version, versions(0).Comments, versions(0).CreatedBy, versions(0).sys_id})
        Next
        Dim skill As SkillPackageModel = OrchestratorAPIClient.GetSkillPackageVersions("Invoices", "1.0")
        Assert.Equal({"1.0", attachment}, {skill.version, skill.sysId})
        Dim codeSigning = OrchestratorAPIClient.GetCodeSigningSettings()
        ' Both settings are looked up through the client's key constants.
        Assert.True(codeSigning(OrchestratorAPIClient.CodeSigningRequiredKey))
        Assert.False(codeSigning(OrchestratorAPIClient.IgnoreCertificateExpiryKey))
    End Sub

    <Fact>
    Public Sub GraphQLErrorsComeBackAsErrorModels()
        SignIn()
        Answer("getCurrentUser", "{""errors"": [{""message"": ""no user"", ""errorType"": ""Auth""}]}")
        ' On an errors reply, GetCurrentUser returns the error models instead of a User.
        Dim errors As ObservableCollection(Of GraphQLErrorModel) = OrchestratorAPIClient.GetCurrentUser()
        Assert.Equal({"no user", "Auth"}, {errors(0).message, errors(0).errorType})
        ' Here the errors are nested under result inside the query. The same error-model list
        ' still comes back.
        Answer("getProcesses", "{""data"": {""snRpaFdn"": {""RPAFoundationQueries"": {""getProcesses"": {""result"": {""data"": null, ""errors"": [{""message"": ""no access"", ""errorType"": ""Role""}]}}}}}}")
        errors = OrchestratorAPIClient.GetProcesses()
        Assert.Equal({"no access", "Role"}, {errors(0).message, errors(0).errorType})
        ' Code-signing settings fall back to False on an error.
        Answer("getRPAConfig", "{""data"": {""snRpaFdn"": {""RPAFoundationQueries"": {""getRPAConfig"": {""result"": {""data"": {""codeSigningRequired"": true}, ""errors"": [{""message"": ""m"", ""errorType"": ""t""}]}}}}}}")
        ' The reply carries both codeSigningRequired true and errors, and the errors win.
        Assert.False(OrchestratorAPIClient.GetCodeSigningSettings()(OrchestratorAPIClient.CodeSigningRequiredKey))
        ' A skill version must match one package version only.
        Dim versions = JObject.Parse(File.ReadAllText(Path.Combine(Data, "graphql", "getPackageVersions.json")))
        Dim list = CType(versions.SelectToken("data.snRpaFdn.RPAFoundationQueries.getPackageVersions"), JArray)
        ' Duplicating the first entry makes two versions match "1.0", so the lookup throws instead
        ' of choosing one.
        list.Add(list(0).DeepClone())
        Answer("getPackageVersions", versions.ToString())
        Assert.Throws(Of Exception)(Function() OrchestratorAPIClient.GetSkillPackageVersions("Invoices", "1.0"))
    End Sub

    <Fact>
    Public Sub PublishesPackagesAndDownloadsTheirAttachments()
        Dim profile = SignIn()
        Dim created As OrchestratorAPIClient.CreatePackageModel = OrchestratorAPIClient.CreatePackages("hash", "Orders", "orders", 1, "{}", "first")
        Assert.Equal({"Orders", "1.0"}, {created.Package.Name, created.PackageVersion.Version})
        Assert.False(String.IsNullOrEmpty(created.Package.ID))
        ' Adding a version to the existing sample package returns that package with the next
        ' version, 1.1.
        created = OrchestratorAPIClient.CreatePackageVersions("hash", "{}", "3c5e7a9b1d2f4e6a8c0b2d4f6a8c0e1f", "second")
        Assert.Equal({"Invoices", "1.1"}, {created.Package.Name, created.PackageVersion.Version})

        Dim errorResponse As String = Nothing
        Dim attachment = "9f1b3d5f7a9c4e1b3d5f7a9c1e3b5d7f"
        ' GetPackage returns the attachment's bytes unchanged and leaves errorResponse as Nothing
        ' on success.
        Assert.Equal(File.ReadAllBytes(Path.Combine(Data, "attachments", attachment)), OrchestratorAPIClient.GetPackage(attachment, errorResponse))
        Assert.Null(errorResponse)
        ' The download sends the stored token as it is: one the instance did not issue is refused.
        profile.AuthToken.AccessToken = "not-issued"
        ' A refused download returns Nothing and puts the server's reply text into errorResponse.
        Assert.Null(OrchestratorAPIClient.GetPackage(attachment, errorResponse))
        Assert.Contains("User Not Authenticated", errorResponse)
    End Sub

    <Fact>
    Public Sub ConfigExampleSignsInAndPrintsDomainsAndUser()
        ' Runs Examples.exe config against this test's server in a child process. Its printed
        ' lines are checked below, including the token lifetime and the global domain entry.
        Dim output = RunExample("config", Server.BaseUrl)
        Assert.Contains("signed in: Bearer token, expires in 1800 s", output)
        Assert.Contains("domain: global (global)", output)
        Assert.Contains("domain: Sales (c90a2f3e7b1d4c6e8f0a1b2c3d4e5f60)", output)
        Assert.Contains("user: rpa.developer (Robin Sample), roles: sn_rpa_fdn.rpa_developer", output)
    End Sub
End Class
