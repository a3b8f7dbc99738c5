Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Security
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports SOLDEREX.RPA.LIB.ZIP

Public Class SoftwareUpdater

    Public Shared Event OnProgressMessage(msg As String)
    Public Shared Event OnInfoMessage(msg As String)
    ''' <summary>
    ''' Raised from the download progress handler with both byte counts as readable size text and
    ''' the percent as a whole number.
    ''' </summary>
    Public Shared Event OnProgress(plugin As Plugin, downloaded As String, totalSize As String, percent As Integer)
    Public Shared Event OnDownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
    Public Shared Event OnDownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)

    ''' <summary>
    ''' Base url of the software update service
    ''' </summary>
    Private Shared _endPoint As String = If(System.Configuration.ConfigurationManager.AppSettings("SoftwareUpdaterEndPoint"), "https://updates.example/api/SoftwareUpdate")

    ''' <summary>
    ''' directory path of RPA Studio db
    ''' </summary>
    Public Shared _localAppDir As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\" + "DorviLioRPA"

    ''' <summary>
    ''' filename of local config/database
    ''' </summary>
    Private Shared _intelliGetFile As String = _localAppDir + "\" + "intelliget.json"

    ''' <summary>
    ''' temporary local config to hold updates when app is busy. the updates from update queue will be installed when app is closed
    ''' </summary>
    Private Shared _intelliUpdateQueueFile As String = _localAppDir + "\" + "intelliupdqueue.json"

    ''' <summary>
    ''' Encrypt local database
    ''' </summary>
    Private Shared _encryptConfig As Boolean = False

    ''' <summary>
    ''' Plugins mirrors the local config file and PluginUpdateQueue mirrors the queue file; each
    ''' collection is also the lock object that the matching save and refresh methods hold while
    ''' reading or writing its file.
    ''' </summary>
    Public Shared Property Plugins As New ObservableCollection(Of Plugin)
    Public Shared Property PluginUpdateQueue As New ObservableCollection(Of Plugin)

    ''' <summary>
    ''' Runs once, before the first use of any shared member: it makes sure the app data folder
    ''' exists so later writes, downloads and extractions under it have a parent, then loads Plugins
    ''' from disk; the queue is first loaded in SyncConfig.
    ''' </summary>
    Shared Sub New()
        If Not My.Computer.FileSystem.DirectoryExists(_localAppDir) Then My.Computer.FileSystem.CreateDirectory(_localAppDir)
        RefreshLocalConfig()
    End Sub

    ''' <summary>
    ''' Only entries in Plugins protect a folder; queued plugins are not consulted, and a failure on
    ''' one folder is swallowed so the remaining folders are still checked.
    ''' </summary>
    Private Shared Sub ClearOrphanFolders()
        Try
            Dim GalvorixDir = New DirectoryInfo(_localAppDir)
            If GalvorixDir.Exists Then
                Dim subFolders() = GalvorixDir.GetDirectories()
                For Each di As DirectoryInfo In subFolders
                    Try
                        ' A folder is kept when its name equals some plugin's ID or
                        ' InstallLocation, so a plugin with ID "A" and InstallLocation "Shared"
                        ' keeps both the "A" and "Shared" folders.
                        If Plugins.Where(Function(p) p.ID.Equals(di.Name) OrElse di.Name.Equals(p.InstallLocation)).FirstOrDefault Is Nothing Then
                            di.Delete(True)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Asks the service's CheckUpdate route for the full list of available plugins; network and
    ''' HTTP errors are not caught here and reach the caller.
    ''' </summary>
    Private Shared Function GetRemoteUpdates() As Plugin()
        Dim response As String = String.Empty
        Using wc As New WebClient()
            Dim proxy As IWebProxy = System.Net.WebRequest.DefaultWebProxy
            ' Sets current-user credentials on the process-wide default proxy, so every later
            ' request using the default proxy is affected, not only this one.
            proxy.Credentials = CredentialCache.DefaultCredentials
            System.Net.WebRequest.DefaultWebProxy = proxy
            wc.UseDefaultCredentials = True
            response = wc.DownloadString(_endPoint + "/CheckUpdate")
        End Using
        If response IsNot Nothing Then
            ' A JSON body of null deserializes to Nothing, which SyncConfig treats as no updates.
            Return JsonConvert.DeserializeObject(Of Plugin())(response)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Order matters: orphan folders are cleared, offline returns False with local state untouched,
    ''' both files are reloaded so the merge compares against what is on disk, and only then is the
    ''' remote list fetched and queued.
    ''' </summary>
    Public Shared Function SyncConfig() As Boolean
        ClearOrphanFolders()

        If Not My.Computer.Network.IsAvailable Or Not Utils.IsServerAccessible() Then
            ' netwoerk not available, use local db
            Return False
        End If

        RefreshLocalConfig()
        RefreshUpdateQueue()

        'update json database and add updates to queue
        Dim remoteUpdates As Plugin() = GetRemoteUpdates()

        If remoteUpdates IsNot Nothing Then
            For Each updPlugin In remoteUpdates
                Dim localPlugin = Plugins.FirstOrDefault(Function(lp) lp.ID.Equals(updPlugin.ID))
                ' A remote plugin is queued when it is unknown locally but Mandatory, or known
                ' locally with a different Signature; new optional plugins are not queued.
                ' Example: local A with signature "x" and remote A with "y" queues A/"y".
                If (localPlugin Is Nothing AndAlso updPlugin.Mandatory) Or (localPlugin IsNot Nothing AndAlso Not String.Equals(localPlugin.Signature, updPlugin.Signature)) Then
                    ' Skips only an exact ID and Signature match, so on the next sync A/"y" is not
                    ' added twice, but a later A/"z" would sit in the queue beside it.
                    If PluginUpdateQueue.FirstOrDefault(Function(lp) lp.ID.Equals(updPlugin.ID) AndAlso lp.Signature.Equals(updPlugin.Signature)) Is Nothing Then
                        PluginUpdateQueue.Add(updPlugin)
                    End If
                End If
            Next
            ' The queue file is rewritten whenever the remote list parsed, even if nothing new was
            ' added.
            SaveUpdateQueue()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Downloads run one after another and block until each finishes; the result of each Download
    ''' is not checked, and True only means at least one download was attempted.
    ''' </summary>
    Public Shared Function DownloadUpdates() As Boolean
        If Not My.Computer.Network.IsAvailable Or Not Utils.IsServerAccessible() Then
            ' network is not available
            Return False
        End If

        Dim pluginsToDownload As New List(Of Plugin)

        If PluginUpdateQueue IsNot Nothing Then
            'download queued updates that are not yet downloaded
            pluginsToDownload.AddRange(PluginUpdateQueue.Where(Function(p) Not IsDownloaded(p)).ToList)
        End If

        If Plugins IsNot Nothing Then
            For Each intelliPlugin In Plugins
                If Not IsDownloaded(intelliPlugin) Then
                    ' A local plugin is skipped when the queue holds the same ID, because both
                    ' versions are saved to the same ID.zip and the queued archive would be
                    ' overwritten.
                    If PluginUpdateQueue.Where(Function(p) p.ID.Equals(intelliPlugin.ID)).FirstOrDefault Is Nothing Then
                        pluginsToDownload.Add(intelliPlugin)
                    End If
                End If
            Next
        End If

        If pluginsToDownload.Count > 0 Then
            For Each plugin In pluginsToDownload
                RaiseEvent OnProgressMessage($"Downloading '{plugin.Name}' update version {plugin.Version}")
                Download(plugin)
            Next
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Local plugins are reinstalled first, then queued ones, each pass in InstallOrder; a queued
    ''' plugin that installs, or is already installed, moves into Plugins and leaves the queue.
    ''' </summary>
    Public Shared Function InstallUpdates() As Boolean
        For Each plugin In Plugins.OrderBy(Function(p) p.InstallOrder)
            If Not IsInstalled(plugin) Then
                If plugin.IsPatch Then
                    RaiseEvent OnProgressMessage($"Applying patch '{plugin.Name}' version {plugin.Version}")
                Else
                    RaiseEvent OnProgressMessage($"Installing '{plugin.Name}' version {plugin.Version}")
                End If
                Install(plugin)
            End If
        Next

        ' ToList takes a snapshot because MovePluginToLocalConfig removes items from the queue,
        ' and changing the collection while enumerating it directly would throw.
        For Each plugin In PluginUpdateQueue.OrderBy(Function(p) p.InstallOrder).ToList
            If Not IsInstalled(plugin) Then
                If plugin.IsPatch Then
                    RaiseEvent OnProgressMessage($"Applying patch '{plugin.Name}' version {plugin.Version}")
                Else
                    RaiseEvent OnProgressMessage($"Installing '{plugin.Name}' version {plugin.Version}")
                End If
                If Install(plugin) Then
                    MovePluginToLocalConfig(plugin)
                End If
            Else
                MovePluginToLocalConfig(plugin)
            End If
        Next
        ' Both files are saved together after all installs, so a moved plugin appears in the
        ' config file and is gone from the queue file.
        SaveConfig()
        SaveUpdateQueue()
        Return False
    End Function

    ''' <summary>
    ''' Replaces any entry with the same ID, then removes the given instance from the queue by
    ''' reference, so it must be the object taken from PluginUpdateQueue.
    ''' </summary>
    Private Shared Sub MovePluginToLocalConfig(_updPlugin As Plugin)
        Dim localPlugin = Plugins.FirstOrDefault(Function(p) p.ID.Equals(_updPlugin.ID))
        If localPlugin IsNot Nothing Then
            Plugins.Remove(localPlugin)
        End If
        Plugins.Add(_updPlugin)
        PluginUpdateQueue.Remove(_updPlugin)
    End Sub

    ''' <summary>
    ''' Picks the same plugins as DownloadUpdates without downloading; it checks only local network
    ''' availability, not the server, and returns an empty list when offline.
    ''' </summary>
    Public Shared Function GetUpdatesForDownload() As List(Of Plugin)
        Dim pluginsToDownload As New List(Of Plugin)
        If My.Computer.Network.IsAvailable Then
            If PluginUpdateQueue IsNot Nothing Then
                'queued updates that are not yet downloaded
                pluginsToDownload.AddRange(PluginUpdateQueue.Where(Function(plugin) Not IsDownloaded(plugin)).ToList)
            End If

            If Plugins IsNot Nothing Then
                For Each intelliPlugin In Plugins
                    If Not IsDownloaded(intelliPlugin) Then
                        If PluginUpdateQueue.Where(Function(p) p.ID.Equals(intelliPlugin.ID)).FirstOrDefault Is Nothing Then
                            pluginsToDownload.Add(intelliPlugin)
                        End If
                    End If
                Next
            End If
        End If
        Return pluginsToDownload
    End Function

    Public Shared Function GetUpdatesForInstall() As List(Of Object)
        Dim update As New List(Of Object)
        If Plugins IsNot Nothing Then
            ' Each item is an anonymous object carrying only Name. And evaluates both sides, so
            ' every plugin's archive is checksummed by both IsDownloaded and IsInstalled.
            update.AddRange(Plugins.Where(Function(plugin) IsDownloaded(plugin) And Not IsInstalled(plugin)).Select(Function(p) New With {p.Name}).ToList)
        End If
        If PluginUpdateQueue IsNot Nothing Then
            update.AddRange(PluginUpdateQueue.Where(Function(plugin) IsDownloaded(plugin) And Not IsInstalled(plugin)).Select(Function(p) New With {p.Name}).ToList)
        End If
        Return update
    End Function

    ''' <summary>
    ''' Reloads the config from disk first, then returns only non-patch plugins whose archive
    ''' matches its Signature and whose marker holds that checksum; patches are always excluded.
    ''' </summary>
    Public Shared Function GetPlugins() As List(Of Plugin)
        RefreshLocalConfig()
        If Plugins IsNot Nothing Then
            Return Plugins.Where(Function(plugin) If(plugin.IsPatch = False, IsDownloaded(plugin) And IsInstalled(plugin), False)).ToList
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' EscapeDataString keeps the key inside one path segment, so "a b/c" is sent as "a%20b%2Fc";
    ''' any network or parse failure yields Nothing rather than an empty array.
    ''' </summary>
    Public Shared Function GetPlugins(searchKey As String) As Plugin()
        Try

            Dim searchEndPoint As String = $"{_endPoint}/SearchPlugin/{Uri.EscapeDataString(searchKey)}"
            Dim response As String = ""
            Using wc As New WebClient()
                Dim proxy As IWebProxy = System.Net.WebRequest.DefaultWebProxy
                proxy.Credentials = CredentialCache.DefaultCredentials
                System.Net.WebRequest.DefaultWebProxy = proxy
                wc.UseDefaultCredentials = True
                response = wc.DownloadString(searchEndPoint)
            End Using
            Dim foundPlugins As Plugin() = JsonConvert.DeserializeObject(Of Plugin())(response)
            If foundPlugins IsNot Nothing Then
                For Each plugin In foundPlugins
                    ' The lookup is by ID in Plugins and judges the local entry's archive and
                    ' signature, so a result not in Plugins is always reported as not installed.
                    plugin.Installed = IsInstalled(plugin.ID)
                Next
            End If
            Return foundPlugins
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Holds the lock on Plugins so a concurrent RefreshLocalConfig cannot clear or fill the
    ''' collection mid-serialization; the file is overwritten, not appended.
    ''' </summary>
    Public Shared Sub SaveConfig()
        Dim plugConv As String = String.Empty
        SyncLock Plugins
            If Plugins IsNot Nothing Then
                plugConv = JsonConvert.SerializeObject(Plugins)
                If Not String.IsNullOrEmpty(plugConv) Then
                    If _encryptConfig Then
                        ' When _encryptConfig is set the JSON is stored as Base64 of its UTF-8
                        ' bytes; RefreshLocalConfig reverses this only under the same flag, so
                        ' both sides must agree or the read fails.
                        plugConv = Convert.ToBase64String(Encoding.UTF8.GetBytes(plugConv))
                    End If
                    My.Computer.FileSystem.WriteAllText(_intelliGetFile, plugConv, False)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same format and overwrite rules as SaveConfig, applied to the queue file under the queue's
    ''' own lock.
    ''' </summary>
    Private Shared Sub SaveUpdateQueue()
        Dim plugConv As String = String.Empty
        SyncLock PluginUpdateQueue
            If PluginUpdateQueue IsNot Nothing Then
                plugConv = JsonConvert.SerializeObject(PluginUpdateQueue)
                If Not String.IsNullOrEmpty(plugConv) Then
                    If _encryptConfig Then
                        plugConv = Convert.ToBase64String(Encoding.UTF8.GetBytes(plugConv))
                    End If
                    My.Computer.FileSystem.WriteAllText(_intelliUpdateQueueFile, plugConv, False)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' A missing file counts as an empty array and clears Plugins, an empty file leaves Plugins as
    ''' they were, and every loaded entry gets Installed recomputed from the files on disk.
    ''' </summary>
    Public Shared Sub RefreshLocalConfig()
        Try
            SyncLock Plugins
                'read local data and populate the collection
                Dim json As String = String.Empty
                If My.Computer.FileSystem.FileExists(_intelliGetFile) Then
                    json = My.Computer.FileSystem.ReadAllText(_intelliGetFile)
                    If Not String.IsNullOrEmpty(json) Then
                        If _encryptConfig Then
                            json = Encoding.UTF8.GetString(Convert.FromBase64String(json))
                        End If
                    End If
                Else
                    ' This keeps the later branch running, so Clear empties Plugins when no config
                    ' file exists yet.
                    json = "[]" ' initialize an empty json collection
                End If

                If Not String.IsNullOrEmpty(json) Then
                    Dim storedPlugins As Plugin() = JsonConvert.DeserializeObject(Of Plugin())(json)
                    ' cleared only once the file has been read, so a file that cannot be read leaves the plugins as they were
                    Plugins.Clear()
                    If storedPlugins IsNot Nothing Then
                        For Each plugin In storedPlugins
                            plugin.Installed = IsInstalled(plugin)
                            Plugins.Add(plugin)
                        Next
                    End If
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike RefreshLocalConfig, the queue is cleared before reading, so a file that fails to read
    ''' or parse leaves the queue empty; queued entries do not get Installed recomputed.
    ''' </summary>
    Private Shared Function RefreshUpdateQueue()
        Try
            SyncLock PluginUpdateQueue
                PluginUpdateQueue.Clear()
                'read local data and populate the queue
                Dim json As String = String.Empty
                If My.Computer.FileSystem.FileExists(_intelliUpdateQueueFile) Then
                    json = My.Computer.FileSystem.ReadAllText(_intelliUpdateQueueFile)
                    If Not String.IsNullOrEmpty(json) Then
                        If _encryptConfig Then
                            json = Encoding.UTF8.GetString(Convert.FromBase64String(json))
                        End If
                    End If
                Else
                    json = "[]" ' initialize an empty json collection
                End If

                If Not String.IsNullOrEmpty(json) Then
                    Dim queuedPlugins As Plugin() = JsonConvert.DeserializeObject(Of Plugin())(json)
                    If queuedPlugins IsNot Nothing Then
                        For Each plugin In queuedPlugins
                            PluginUpdateQueue.Add(plugin)
                        Next
                    End If
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Downloaded means ID.zip exists and its checksum equals Signature by an exact ordinal
    ''' comparison; a plugin with an empty Signature never counts, and the whole archive is reread
    ''' on every call.
    ''' </summary>
    Public Shared Function IsDownloaded(plugin As Plugin) As Boolean
        If My.Computer.FileSystem.FileExists(_localAppDir + "\" + plugin.ID + ".zip") Then
            Dim _zipChecksum As String = Utils.GetChecksumBuffered(_localAppDir + "\" + plugin.ID + ".zip")
            If Not String.IsNullOrEmpty(plugin.Signature) AndAlso _zipChecksum.Equals(plugin.Signature) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Looks up the first Plugins entry with that ID; an unknown ID returns False.
    ''' </summary>
    Public Shared Function IsInstalled(id As String) As Boolean
        Dim _result = Plugins.FirstOrDefault(Function(p) p.ID.Equals(id))
        If _result IsNot Nothing Then
            Return IsInstalled(_result)
        End If
        Return False
    End Function

    ''' <summary>
    ''' All four must hold: ID.zip exists, the marker file exists in the install folder, the archive
    ''' checksum equals Signature, and the marker text contains that checksum.
    ''' </summary>
    Public Shared Function IsInstalled(plugin As Plugin) As Boolean
        If plugin IsNot Nothing Then
            ' InstallLocation is a folder name under the app data folder and falls back to the
            ' plugin ID when empty.
            Dim _installLocation As String = If(String.IsNullOrEmpty(plugin.InstallLocation), _localAppDir + "\" + plugin.ID, _localAppDir + "\" + plugin.InstallLocation)
            If My.Computer.FileSystem.FileExists(_localAppDir + "\" + plugin.ID + ".zip") AndAlso
               My.Computer.FileSystem.FileExists(_installLocation + "\" + "_plugin.install") Then
                Dim _installedChecksumState As String = My.Computer.FileSystem.ReadAllText(_installLocation + "\" + "_plugin.install")
                Dim _zipChecksum As String = Utils.GetChecksumBuffered(_localAppDir + "\" + plugin.ID + ".zip")

                ' check if installed signature matches with the signature of new plugin
                If _zipChecksum.Equals(plugin.Signature) Then
                    ' installed signature matches with new plugin
                    ' check _plugin.install file for the existence of a checksum
                    If _installedChecksumState.Contains(_zipChecksum) Then
                        ' installed files is updated
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when at least one instance of any of the four named processes is running.
    ''' </summary>
    Public Shared Function IsApplicationOpen() As Boolean
        Dim rpaCount As Integer = Process.GetProcessesByName("SOLDEREX.RPASTUDIO").Count
        Dim rpaRobotCount As Integer = Process.GetProcessesByName("SOLDEREX.ROBOT").Count
        Dim rpaEngineCount As Integer = Process.GetProcessesByName("SOLDEREX.RPA.ROBOT").Count
        Dim rdaEngineCount As Integer = Process.GetProcessesByName("SOLDEREX.RDA.ROBOT").Count
        Return rpaCount > 0 Or
               rpaRobotCount > 0 Or
               rpaEngineCount > 0 Or
               rdaEngineCount > 0
    End Function
    ''' <summary>
    ''' Kills every instance of the same four processes; a Kill that fails is not caught and stops
    ''' the loops.
    ''' </summary>
    Private Shared Function TerminateProcesses() As Boolean
        For Each item In Process.GetProcessesByName("SOLDEREX.RPASTUDIO")
            item.Kill()
        Next
        For Each item In Process.GetProcessesByName("SOLDEREX.ROBOT")
            item.Kill()
        Next
        For Each item In Process.GetProcessesByName("SOLDEREX.RPA.ROBOT")
            item.Kill()
        Next
        For Each item In Process.GetProcessesByName("SOLDEREX.RDA.ROBOT")
            item.Kill()
        Next
        Return True
    End Function

    ''' <summary>
    ''' Downloads the archive file from the server using the protocol of the plugin url
    ''' </summary>
    Public Shared Function Download(plugin As Plugin) As Boolean
        Using wc As New WebClient()
            Dim proxy As IWebProxy = System.Net.WebRequest.DefaultWebProxy
            proxy.Credentials = CredentialCache.DefaultCredentials
            System.Net.WebRequest.DefaultWebProxy = proxy
            wc.UseDefaultCredentials = True
            'download file
            AddHandler wc.DownloadProgressChanged,
                Sub(sender As Object, e As DownloadProgressChangedEventArgs)
                    ' Both Long counts become Double so the division keeps its fraction: 512 of
                    ' 2048 bytes gives 25.
                    Dim bytesIn = Double.Parse((e.BytesReceived).ToString)
                    Dim totalBytes = Double.Parse(e.TotalBytesToReceive.ToString)
                    Dim percentage As Double = If(totalBytes > 0, (bytesIn / totalBytes) * 100, 0) ' no length sent: total is -1

                    ' Truncation gives a whole percent rounded down, so 99.9 is reported as 99.
                    RaiseEvent OnProgress(plugin, e.BytesReceived.ToPrettySize(0), e.TotalBytesToReceive.ToPrettySize(0), Integer.Parse(Math.Truncate(percentage).ToString))
                End Sub
            Dim downloadError As Exception = Nothing, downloadHandled As Boolean = False
            AddHandler wc.DownloadFileCompleted, Sub(sender As Object, e As AsyncCompletedEventArgs)
                                                     downloadError = e.Error
                                                     downloadHandled = True
                                                 End Sub
            wc.DownloadFileAsync(
                                    New System.Uri(plugin.Url), ' Param1 = Link of file 
                                    _localAppDir + "\" + plugin.ID + ".zip" ' Param2 = Path to save 
                                    )
            ' IsBusy alone can turn False before the completed handler has run; waiting for
            ' downloadHandled too guarantees downloadError is set before it is read.
            While wc.IsBusy OrElse Not downloadHandled
                Threading.Thread.Sleep(1000)
            End While
            If downloadError IsNot Nothing Then
                'delete the partial file and tell why the download failed
                If My.Computer.FileSystem.FileExists(_localAppDir + "\" + plugin.ID + ".zip") Then My.Computer.FileSystem.DeleteFile(_localAppDir + "\" + plugin.ID + ".zip")
                RaiseEvent OnProgressMessage(downloadError.Message)
                Return False
            End If
            Return True
        End Using
    End Function

    ''' <summary>
    ''' The archive is removed with errors ignored, then the install folder. If the folder cannot be
    ''' removed, only the marker is deleted so IsInstalled returns False and the plugin is installed
    ''' again, and the folder error is still rethrown to the caller.
    ''' </summary>
    Public Shared Sub Delete(_plugin As Plugin)
        Dim _zipFile As String = _localAppDir + "\" + _plugin.ID + ".zip"
        Dim _installLocation As String = If(String.IsNullOrEmpty(_plugin.InstallLocation), _localAppDir + "\" + _plugin.ID, _localAppDir + "\" + _plugin.InstallLocation)
        Try
            If My.Computer.FileSystem.FileExists(_zipFile) Then My.Computer.FileSystem.DeleteFile(_zipFile)
        Catch
        End Try
        Try
            If My.Computer.FileSystem.DirectoryExists(_installLocation) Then
                My.Computer.FileSystem.DeleteDirectory(_installLocation, FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
        Catch
            Try
                'cannot delete folder, modules in the folder cannot be deleted as these are being used by this process
                'delete checksum installation to force update on next launch or start of modules
                If My.Computer.FileSystem.FileExists(_installLocation + "\" + "_plugin.install") Then
                    My.Computer.FileSystem.DeleteFile(_installLocation + "\" + "_plugin.install")
                End If
            Catch
            End Try
            ' Rethrows the exception from the folder deletion; the inner marker-deletion Try has
            ' already ended.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Needs ID.zip to exist, otherwise returns False. Success is decided by IsInstalled
    ''' afterwards, so an archive whose checksum differs from Signature is still extracted but
    ''' reports False.
    ''' </summary>
    Public Shared Function Install(plugin As Plugin) As Boolean
        Dim _workspace As String = _localAppDir + "\" + plugin.ID
        Dim _fileName As String = _workspace + ".zip"

        If My.Computer.FileSystem.FileExists(_fileName) Then
            Dim _installLocation As String = If(String.IsNullOrEmpty(plugin.InstallLocation), _localAppDir + "\" + plugin.ID, _localAppDir + "\" + plugin.InstallLocation)
            Dim _installDirInfo = New DirectoryInfo(_installLocation)
            ' A full plugin's folder is wiped first, so files absent from the new archive do not
            ' linger and the marker restarts with one line; a patch extracts over the existing
            ' files, for example into a folder it shares with its base plugin.
            If _installDirInfo.Exists AndAlso Not plugin.IsPatch Then _installDirInfo.Delete(True)
            _installDirInfo = New DirectoryInfo(_installLocation)
            If Not _installDirInfo.Exists Then
                _installDirInfo.Create()
                _installDirInfo = New DirectoryInfo(_installLocation)
            End If

            If _installDirInfo.Exists Then
                'extract files from Zip archive
                Using zip As ZipFile = New ZipFile(_fileName)
                    ' extract files
                    zip.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently
                    zip.ExtractAll(_installLocation)
                End Using

                ' Appends rather than overwrites, so a patched folder's marker keeps the checksums
                ' of earlier installs next to the new one.
                My.Computer.FileSystem.WriteAllText(_installLocation + "\" + "_plugin.install", Utils.GetChecksumBuffered(_fileName) + Environment.NewLine, True)
                plugin.Installed = IsInstalled(plugin)
                ' InstalledDate is set only when the recheck succeeds, so a failed install keeps
                ' its previous date.
                If plugin.Installed Then plugin.InstalledDate = Date.Now

                Return plugin.Installed
            End If
        End If
        Return False
    End Function

End Class
