Imports System.Configuration
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Instance
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SOLDEREX.RPA.INSTALL
Imports Xunit

''' <summary>
''' Starts the instance stand-in on an empty data folder for each test.
''' </summary>
Public MustInherit Class InstanceTest
    Implements IDisposable

    ''' <summary>
    ''' The server publishes this folder's files at their relative paths. Each test's zips and
    ''' replies are written here.
    ''' </summary>
    Protected ReadOnly Data As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Protected ReadOnly Server As InstanceServer

    ''' <summary>
    ''' Subclasses choose the port. InstallTests picks a free one, and UpdaterTests uses the port
    ''' App.config gives the update service.
    ''' </summary>
    Protected Sub New(port As Integer)
        Server = New InstanceServer(port, Data)
    End Sub

    ''' <summary>
    ''' Puts a zip of the named files (each with fresh text) into the data folder's repository under its
    ''' SHA-256, and returns that.
    ''' </summary>
    Protected Function AddZip(ParamArray names As String()) As String
        Dim zip = Path.Combine(Data, "new.zip")
        ' The archive is closed by the Using block before the checksum is taken, because the zip
        ' is complete only once it is disposed.
        Using archive = ZipFile.Open(zip, ZipArchiveMode.Create)
            For Each name In names
                Using writer As New StreamWriter(archive.CreateEntry(name).Open())
                    ' The GUID makes every zip's content unique. Two zips of the same names
                    ' therefore still get different checksums and repository file names.
                    writer.Write(name & Guid.NewGuid().ToString())
                End Using
            Next
        End Using
        Dim signature = Utils.GetChecksumBuffered(zip)
        ' The host downloads a version by signature. Naming the file after its checksum puts it
        ' where that download looks.
        File.Move(zip, Path.Combine(Directory.CreateDirectory(Path.Combine(Data, "repository")).FullName, signature & ".zip"))
        Return signature
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

Public Class InstallTests
    Inherits InstanceTest

    Public Sub New()
        MyBase.New(FreePort())
    End Sub

    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Assigning to the function's name sets its return value, here the port the OS picked.
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' Has the stand-in serve a host with these plugins and patches, and loads it through GetRemoteConfig.
    ''' </summary>
    Private Function ServeAndLoad(plugins As FrameworkPlugin(), ParamArray patches As FrameworkPatch()) As FrameworkHost
        ' RepositoryUrl is given relative here. After loading it comes back prefixed with the
        ' server address, as the next test shows.
        Dim host As New FrameworkHost With {.RepositoryUrl = "/repository"}
        For Each plugin In plugins
            host.Plugins.Add(plugin)
        Next
        For Each patch In patches
            host.Dependencies.Add(patch)
        Next
        ' The server publishes PluginsConfig.json, and GetRemoteConfig fetches it from there.
        Serializers.ObjectToJsonFile(host, Path.Combine(Data, "PluginsConfig.json"))
        Return FrameworkHost.GetRemoteConfig(Server.BaseUrl)
    End Function

    Private Shared Function NewPlugin(name As String, version As String, signature As String, Optional mandatory As Boolean = True, Optional installOrder As Integer = 1) As FrameworkPlugin
        Dim plugin As New FrameworkPlugin With {.Name = name, .Mandatory = mandatory, .InstallOrder = installOrder}
        plugin.Versions.Add(New FrameworkPluginVersion With {.Version = version, .Signature = signature})
        Return plugin
    End Function

    <Fact>
    Public Sub GetsTheRemoteConfigAndSavesItLocally()
        Dim plugin = NewPlugin("robot", "1.0", AddZip("robot.txt"))
        Dim host = ServeAndLoad({plugin})
        Assert.Equal(Server.BaseUrl, host.EndPoint)
        Assert.Equal(Server.BaseUrl & "/repository", host.RepositoryUrl)
        ' Loading creates the runtime folder even before anything is installed.
        Assert.True(Directory.Exists(host.RuntimePath))
        ' GetRemoteConfig also saves what it loaded to the local path for that address.
        Dim saved = Serializers.JSONFileToObject(Of FrameworkHost)(FrameworkHost.GetConfigPath(Server.BaseUrl))
        Assert.Equal(host.EndPoint, saved.EndPoint)
        Dim savedPlugin = saved.FindPluginById(plugin.ID)
        Assert.Equal(plugin.Versions(0).Signature, savedPlugin.LatestPluginVersion.Signature)
        Assert.Null(saved.FindPluginById(Guid.NewGuid().ToString()))
        ' Nothing is installed yet, because Sync has not run.
        Assert.False(saved.IsPluginInstalled(plugin.ID, savedPlugin.LatestPluginVersion))
    End Sub

    <Fact>
    Public Sub ErrorRepliesGiveNoConfig()
        Dim base64 = Function(json As String) Convert.ToBase64String(Encoding.UTF8.GetBytes(json))
        Dim valid = base64("{""data"": {}, ""errors"": []}")
        Dim errors = "[{""errorType"": ""Config"", ""message"": ""no plugins""}]"
        ' In order: a valid result; an error next to a valid result; a failure with no result; and
        ' a result whose decoded errors array is not empty. Only the first gives a config.
        Dim replies = {"{""result"": """ & valid & """}",
                       "{""error"": {""message"": ""User Not Authenticated""}, ""result"": """ & valid & """}",
                       "{""status"": ""failure""}",
                       "{""result"": """ & base64("{""data"": {}, ""errors"": " & errors & "}") & """}"}
        For i = 0 To replies.Length - 1
            ' The stand-in serves its data folder's files at their paths, so this file answers for the instance at /i.
            Dim reply = Path.Combine(Data, i.ToString(), "api", "sn_rpa_fdn", "getpluginsconfig")
            Directory.CreateDirectory(Path.GetDirectoryName(reply))
            File.WriteAllText(reply, replies(i))
        Next
        Assert.NotNull(FrameworkHost.GetRemoteConfig(Server.BaseUrl & "/0"))
        Assert.Null(FrameworkHost.GetRemoteConfig(Server.BaseUrl & "/1"))
        Assert.Null(FrameworkHost.GetRemoteConfig(Server.BaseUrl & "/2"))
        Assert.Null(FrameworkHost.GetRemoteConfig(Server.BaseUrl & "/3"))
        Dim thrown = Assert.Throws(Of Exception)(Sub() FrameworkHost.HandleError(JArray.Parse(errors)))
        ' One error gives its type line, then its message line, then two line breaks, which is
        ' what joining "Config", "no plugins", "" and "" with line breaks produces.
        Assert.Equal(String.Join(Environment.NewLine, "Config", "no plugins", "", ""), thrown.Message)
        ' With False, the same errors do not throw.
        FrameworkHost.HandleError(JArray.Parse(errors), False)
    End Sub

    <Fact>
    Public Sub SyncInstallsMandatoryPluginsWithTheirPatches()
        Dim patch As New FrameworkPatch With {.Name = "patch", .Version = "1", .Signature = AddZip("patch.txt"), .InstallLocation = "sub"}
        ' This first version's signature has no zip. Sync installs only the latest version, 10.0,
        ' so the missing zip is never requested.
        Dim robot = NewPlugin("robot", "1.5", New String("A"c, 64))
        Dim latest As New FrameworkPluginVersion With {.Version = "10.0", .Signature = AddZip("robot.txt")}
        latest.References.Add(New FrameworkPatchReference With {.ID = patch.ID})
        robot.Versions.Add(latest)
        Dim notMandatory = NewPlugin("extra", "1.0", AddZip("extra.txt"), mandatory:=False)
        Dim host = ServeAndLoad({robot, notMandatory}, patch)
        Dim progress As New List(Of String)
        AddHandler host.OnDownload, Sub(message, percent)
                                        ' OnDownload may be raised from more than one thread, so
                                        ' the list is locked.
                                        SyncLock progress
                                            progress.Add(message)
                                        End SyncLock
                                    End Sub
        Assert.True(host.Sync())
        Dim folder = Path.Combine(host.RuntimePath, robot.ID, "10.0")
        Assert.True(File.Exists(Path.Combine(folder, "robot.txt")))
        Assert.True(File.Exists(Path.Combine(folder, "sub", "patch.txt")))
        ' The install record lists the plugin's ID and signature first, then each installed
        ' patch's ID and signature.
        Assert.Equal({robot.ID & ":" & latest.Signature, patch.ID & ":" & patch.Signature}, File.ReadAllLines(Path.Combine(folder, "_plugin.install")))
        Assert.Contains(progress, Function(m) m.StartsWith("Downloading robot - ") AndAlso m.EndsWith(" B."))
        ' The non-mandatory plugin is skipped by Sync.
        Assert.False(host.FindPluginById(notMandatory.ID).IsAnyVersionInstalled(host.RuntimePath))
        ' A host read back from the saved file learns what is installed through Refresh.
        Dim saved = Serializers.JSONFileToObject(Of FrameworkHost)(FrameworkHost.GetConfigPath(host.EndPoint))
        Dim savedRobot = saved.FindPluginById(robot.ID)
        Assert.Equal("10.0", savedRobot.LatestVersion)
        ' A host read from file has no install status until Refresh checks the runtime folder.
        ' Refresh also marks the referenced patch.
        savedRobot.Refresh(saved, saved.RuntimePath, savedRobot.LatestPluginVersion)
        Assert.Equal({"Installed", "Installed"}, {savedRobot.Status, saved.Dependencies(0).Status})
        Assert.True(savedRobot.LatestPluginVersion.Installed)
        Assert.True(savedRobot.IsAnyVersionInstalled(saved.RuntimePath))
        ' Versions rank part by part, so 1.10 comes after 1.9.
        savedRobot.Versions(0).Version = "1.9"
        savedRobot.Versions(1).Version = "1.10"
        Assert.Equal("1.10", savedRobot.LatestVersion)
    End Sub

    <Fact>
    Public Sub HostSyncStopsAtTheFirstFailureInInstallOrder()
        Dim later = NewPlugin("later", "1.0", AddZip("later.txt"), installOrder:=2)
        ' Install order 1 runs first. With no zip under its signature the download returns 404, so
        ' "later" is never attempted and keeps an empty status.
        Dim missing = NewPlugin("missing", "1.0", New String("B"c, 64), installOrder:=1)
        Dim host = ServeAndLoad({later, missing})
        Assert.False(host.Sync())
        Dim failed = host.FindPluginById(missing.ID)
        Assert.Equal("Failed", failed.Status)
        Assert.Contains("could not be downloaded", failed.StatusMessage)
        Assert.Contains("404", failed.StatusMessage)
        Assert.Equal("", host.FindPluginById(later.ID).Status)
        ' With True, the same failure is thrown instead of returned as False.
        Assert.Throws(Of Exception)(Function() host.Sync(True))
        ' A patch that the host does not list, or that cannot be downloaded, fails the plugin's sync.
        Dim plugin = host.FindPluginById(later.ID), version = plugin.LatestPluginVersion
        ' The new reference's ID matches no patch the host lists, so the plugin's sync fails.
        version.References.Add(New FrameworkPatchReference)
        Assert.False(plugin.Sync(host, host.RuntimePath, version))
        ' The patch is now listed, but no zip has its signature, so the download fails and the
        ' patch itself is marked Failed.
        host.Dependencies.Add(New FrameworkPatch With {.ID = version.References(0).ID, .Signature = New String("E"c, 64)})
        Assert.False(plugin.Sync(host, host.RuntimePath, version))
        Assert.Equal("Failed", host.Dependencies(0).Status)
    End Sub

    <Fact>
    Public Sub AZipThatDoesNotMatchItsSignatureIsNotInstalled()
        Dim signature = New String("C"c, 64)
        ' The server still publishes the file under the requested name, so the download succeeds.
        ' Only the checksum check fails, and no version folder is left behind.
        File.Move(Path.Combine(Data, "repository", AddZip("robot.txt") & ".zip"), Path.Combine(Data, "repository", signature & ".zip"))
        Dim host = ServeAndLoad({NewPlugin("robot", "1.0", signature)})
        Dim plugin = host.Plugins(0)
        Assert.False(plugin.Sync(host, host.RuntimePath, plugin.LatestPluginVersion))
        Assert.Equal("Failed", plugin.Status)
        Assert.False(Directory.Exists(Path.Combine(host.RuntimePath, plugin.ID, "1.0")))
        Assert.False(host.Sync())
    End Sub

    <Fact>
    Public Sub InstallPathsStayInsideTheirFolders()
        ' "../outside" would resolve above the plugin folder, so the patch is refused and nothing
        ' is created there.
        Dim patch As New FrameworkPatch With {.Name = "patch", .Signature = AddZip("patch.txt"), .InstallLocation = "../outside"}
        Dim robot = NewPlugin("robot", "1.0", AddZip("robot.txt"))
        robot.Versions(0).References.Add(New FrameworkPatchReference With {.ID = patch.ID})
        Dim host = ServeAndLoad({robot}, patch)
        Dim plugin = host.Plugins(0), version = plugin.LatestPluginVersion
        Assert.False(plugin.Sync(host, host.RuntimePath, version))
        Assert.Equal("Failed", host.Dependencies(0).Status)
        Assert.Contains("outside of the plugin folder", host.Dependencies(0).StatusMessage)
        Assert.False(Directory.Exists(Path.Combine(host.RuntimePath, plugin.ID, "outside")))
        ' ID is read back as a GUID, so only a version can name the plugin's own or its parent folder.
        For Each badVersion In {"", ".."}
            version.Version = badVersion
            Assert.Contains("invalid install path", Assert.Throws(Of Exception)(Function() plugin.Sync(host, host.RuntimePath, version)).Message)
        Next
    End Sub

    <Fact>
    Public Sub ExtractsTheAutomationFileFromNestedZips()
        Dim project = Directory.CreateDirectory(Path.Combine(Data, "project")).FullName
        Dim ibot = Path.Combine(Data, "flow.ibot"), inner = Path.Combine(Data, "inner.zip"), outer = Path.Combine(project, "download.zip")
        File.WriteAllText(ibot, "flow")
        Using archive = ZipFile.Open(inner, ZipArchiveMode.Create)
            archive.CreateEntryFromFile(ibot, "flow.ibot")
        End Using
        Using archive = ZipFile.Open(outer, ZipArchiveMode.Create)
            archive.CreateEntryFromFile(inner, "inner.zip")
        End Using
        Dim validated = True, automationFile = ""
        ' The outer zip holds only the inner zip. Finding flow.ibot shows both levels are
        ' unpacked.
        Utils.ExtractAutomationProject(project, outer, False, False, validated, automationFile)
        ' validated starts True, so this check shows the call sets it to False.
        Assert.False(validated)
        Assert.Equal("flow.ibot", Path.GetFileName(automationFile))
        Assert.Equal("flow", File.ReadAllText(automationFile))
        ' The automation file ends up in a folder below the project folder, not in it.
        Assert.NotEqual(project, Path.GetDirectoryName(automationFile))
    End Sub

    <Fact>
    Public Sub InstallExampleInstallsTheSampleData()
        Dim sample = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "Instance", "data"))
        ' A second server on its own port publishes the sample data. The class's own server keeps
        ' its empty folder.
        Using instance As New InstanceServer(FreePort(), sample)
            Dim output = RunExample("install", instance.BaseUrl)
            Assert.Contains("synced: True", output)
            ' Single requires exactly one such line. Its text after the 25-character prefix
            ' "Sample robot plugin 1.0: " is the install folder.
            Dim folder = output.Split({vbLf}, StringSplitOptions.None).Single(Function(l) l.StartsWith("Sample robot plugin 1.0: ")).Substring(25).Trim()
            ' The folder is Runtime, then the plugin's ID, then its version.
            Assert.EndsWith("Runtime/6f1c2e0a-4b8d-4c1e-9a57-2d3b8e4f7a10/1.0", folder)
            Assert.True(File.Exists(Path.Combine(folder, "plugin.txt")))
            Assert.True(File.Exists(Path.Combine(folder, "patch.txt")))
        End Using
    End Sub
End Class

Public Class UpdaterTests
    Inherits InstanceTest

    ''' <summary>
    ''' The stand-in listens where the tests' App.config points the update service, and each test starts
    ''' with no local plugins and an empty update queue.
    ''' </summary>
    Public Sub New()
        ' Listening on the App.config port makes the updater's requests reach this test's server.
        MyBase.New(New Uri(ConfigurationManager.AppSettings("SoftwareUpdaterEndPoint")).Port)
        ' SoftwareUpdater keeps its plugins and queue in shared state. Both are emptied, the empty
        ' plugin list is saved, and the queue file is removed, so nothing carries over between
        ' tests.
        SoftwareUpdater.Plugins.Clear()
        SoftwareUpdater.SaveConfig()
        SoftwareUpdater.PluginUpdateQueue.Clear()
        File.Delete(Path.Combine(SoftwareUpdater._localAppDir, "intelliupdqueue.json"))
    End Sub

    Private Function NewUpdate(name As String, mandatory As Boolean) As Plugin
        Dim signature = AddZip(name & ".txt")
        Return New Plugin With {.ID = Guid.NewGuid().ToString(), .Name = name, .Version = "1.0", .Mandatory = mandatory, .Signature = signature, .Url = "/repository/" & signature & ".zip"}
    End Function

    Private Sub ServeUpdates(ParamArray plugins As Plugin())
        ' The update service's plugin list is read from updates/Plugins.json in the data folder.
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(Data, "updates")).FullName, "Plugins.json"), JsonConvert.SerializeObject(plugins))
    End Sub

    <Fact>
    Public Sub QueuesDownloadsAndInstallsUpdates()
        Dim update = NewUpdate("tool", True)
        update.InstallLocation = "Tool"
        ServeUpdates(update, NewUpdate("extra", False))
        SoftwareUpdater.SyncConfig()
        ' Only the mandatory update is queued by SyncConfig.
        Assert.Equal({update.ID}, SoftwareUpdater.PluginUpdateQueue.Select(Function(p) p.ID))
        Assert.True(SoftwareUpdater.DownloadUpdates())
        Assert.True(SoftwareUpdater.IsDownloaded(SoftwareUpdater.PluginUpdateQueue(0)))
        ' Installing empties the queue and moves the plugin into the local plugin list.
        SoftwareUpdater.InstallUpdates()
        Assert.Empty(SoftwareUpdater.PluginUpdateQueue)
        Dim installed = SoftwareUpdater.GetPlugins().Single()
        Assert.Equal(update.ID, installed.ID)
        Assert.True(File.Exists(Path.Combine(SoftwareUpdater._localAppDir, "Tool", "tool.txt")))
        Dim found = SoftwareUpdater.GetPlugins("tool").Single()
        Assert.Equal(update.ID, found.ID)
        Assert.True(found.Installed)
        ' A local config that cannot be read whole leaves the plugins as they were, so a later save loses none.
        Dim config = Path.Combine(SoftwareUpdater._localAppDir, "intelliget.json"), saved = File.ReadAllText(config)
        ' The first text is cut-off JSON. The second lists two entries with the same ID, one of
        ' them with no signature. Neither replaces the loaded plugins.
        For Each content In {"[{", JsonConvert.SerializeObject({New Plugin With {.ID = update.ID, .InstallLocation = "Tool"}, installed})}
            File.WriteAllText(config, content)
            SoftwareUpdater.RefreshLocalConfig()
            Assert.Contains(installed.Signature, SoftwareUpdater.Plugins.Select(Function(p) p.Signature))
        Next
        ' Restores the real local config for the steps that follow.
        File.WriteAllText(config, saved)
        ' An installed plugin whose signature changed is queued again, mandatory or not.
        Dim newer = NewUpdate("tool", False)
        newer.ID = update.ID
        ServeUpdates(newer)
        SoftwareUpdater.SyncConfig()
        ' Same ID with a new signature is queued, even though this update is not mandatory.
        Assert.Equal({newer.Signature}, SoftwareUpdater.PluginUpdateQueue.Select(Function(p) p.Signature))
        Assert.True(SoftwareUpdater.IsInstalled(update.ID))
        ' Downloaded and installed both go by the zip's checksum.
        Dim zip = Path.Combine(SoftwareUpdater._localAppDir, update.ID & ".zip")
        ' One extra byte changes the zip's checksum, so both checks fail for this plugin.
        File.AppendAllText(zip, " ")
        Assert.False(SoftwareUpdater.IsDownloaded(installed))
        Assert.False(SoftwareUpdater.IsInstalled(installed))
        SoftwareUpdater.Delete(installed)
        Assert.False(File.Exists(zip))
        Assert.False(Directory.Exists(Path.Combine(SoftwareUpdater._localAppDir, "Tool")))
        ' A server that sends no length gives no negative percentage.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' A one-shot raw HTTP/1.0 server sends its body with no Content-Length and then closes.
        ' The response length is then reported as -1.
        Threading.Tasks.Task.Run(Sub()
                                     Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                         stream.Read(New Byte(4095) {}, 0, 4096)
                                         Dim reply = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & vbCrLf & New String("x"c, 100000))
                                         stream.Write(reply, 0, reply.Length)
                                     End Using
                                 End Sub)
        Dim percents As New List(Of Integer)
        Dim onProgress As SoftwareUpdater.OnProgressEventHandler = Sub(plugin As Plugin, downloaded As String, totalSize As String, percent As Integer) percents.Add(percent)
        AddHandler SoftwareUpdater.OnProgress, onProgress
        Threading.Tasks.Task.Run(Function() SoftwareUpdater.Download(New Plugin With {.ID = Guid.NewGuid().ToString(), .Url = "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/x.zip"})).Wait()
        ' The event is shared, so the handler is removed before other tests run.
        RemoveHandler SoftwareUpdater.OnProgress, onProgress
        listener.Stop()
        Assert.NotEmpty(percents)
        Assert.All(percents, Sub(percent) Assert.InRange(percent, 0, 100))
    End Sub

    <Fact>
    Public Sub PluginCommandsDownloadInstallAndDelete()
        ServeUpdates(NewUpdate("widget", False))
        Dim plugin = SoftwareUpdater.GetPlugins("widget").Single()
        Assert.False(plugin.Installed)
        Assert.True(plugin.CmdDownLoadPlugin.CanExecute(Nothing))
        plugin.CmdDownLoadPlugin.Execute(Nothing)
        ' The commands do their work in the background. WaitWhileBusy polls until the plugin is no
        ' longer busy.
        WaitWhileBusy(plugin)
        Assert.True(SoftwareUpdater.IsInstalled(plugin))
        Assert.Contains(plugin, SoftwareUpdater.Plugins)
        plugin.CmdDeletePlugin.Execute(Nothing)
        WaitWhileBusy(plugin)
        Assert.False(SoftwareUpdater.IsDownloaded(plugin))
        Assert.False(Directory.Exists(Path.Combine(SoftwareUpdater._localAppDir, plugin.ID)))
        Assert.DoesNotContain(plugin.ID, SoftwareUpdater.Plugins.Select(Function(p) p.ID))
        ' A failed download or install is counted and told.
        Dim missing As New Plugin With {.ID = Guid.NewGuid().ToString(), .Signature = New String("D"c, 64), .Url = Server.BaseUrl & "/repository/missing.zip"}
        missing.CmdDownLoadPlugin.Execute(Nothing)
        WaitWhileBusy(missing)
        Assert.Equal(1, missing.DownloadFailedAttempts)
        Assert.Contains("404", missing.ProgressMessage)
        ' A file at the path of the plugin's folder makes the install fail after the download has
        ' succeeded.
        File.WriteAllText(Path.Combine(SoftwareUpdater._localAppDir, plugin.ID), "a file where the plugin's folder goes")
        plugin.CmdDownLoadPlugin.Execute(Nothing)
        WaitWhileBusy(plugin)
        Assert.Equal(1, plugin.InstallFailedAttempts)
        Assert.Contains(plugin.ID, plugin.ProgressMessage)
        ' A command that fails before it starts its work does not stay busy.
        SoftwareUpdater.Plugins.Add(New Plugin)
        plugin.CmdDownLoadPlugin.Execute(Nothing)
        Assert.False(plugin.IsBusy)
        SoftwareUpdater.Plugins.Clear()
    End Sub

    Private Shared Sub WaitWhileBusy(plugin As Plugin)
        ' Polls every 100 ms, 100 times, for about ten seconds. After that it returns silently and
        ' the test's own checks decide.
        For i = 1 To 100
            If Not plugin.IsBusy Then Exit Sub
            Threading.Thread.Sleep(100)
        Next
    End Sub
End Class
