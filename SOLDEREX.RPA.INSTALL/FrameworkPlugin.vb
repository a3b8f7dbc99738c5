' Describes a downloadable plugin and installs a chosen version of it under
' runtimePath\ID\Version. Sync creates the runtime and plugin folders, checks that each lies
' strictly inside the one above, and downloads the version archive keyed by its Signature. It then
' waits for other running instances if needed and calls Install, which wipes the version folder,
' unpacks the archive and appends an "ID:checksum" line to its _plugin.install marker. Once
' IsInstalled finds "ID:Signature" there, Sync installs each referenced patch from the host's
' Dependencies into the same folder and relays their events. Refresh re-marks what is already on
' disk without downloading.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports SOLDEREX.RPA.LIB.ZIP
Public Class FrameworkPlugin
    Inherits FrameworkBase

    Public Event OnInstalltion(Message As String)
    Public Event OnMessage(msg As String)

    ''' <summary>
    ''' Cached result of LatestVersion. When Versions is Nothing or empty, the getter returns
    ''' whatever was cached last, which is Nothing at first.
    ''' </summary>
    Private pLatestVersion As String
    <[ReadOnly](True), JsonIgnore>
    Public ReadOnly Property LatestVersion As String
        Get
            If Not Me.Versions Is Nothing AndAlso Me.Versions.Count > 0 Then
                Try
                    ' Versions are ranked part by part, so "1.10" beats "1.9" whatever the culture, and a
                    ' bare number such as "2" counts as "2.0". If any version does not parse, the whole
                    ' ranking throws and is ignored.
                    Me.pLatestVersion = Me.Versions.OrderByDescending(Function(v) System.Version.Parse(If(v.Version.Contains("."), v.Version, v.Version & ".0"))).FirstOrDefault.Version
                Catch ex As Exception
                    ' A failed ranking leaves Nothing, so the fallback below takes the first
                    ' listed version instead.
                    Me.pLatestVersion = Nothing

                End Try

                ' Errors in the fallback are swallowed, so the getter does not throw from here.
                Try
                    If String.IsNullOrEmpty(Me.pLatestVersion) Then
                        Me.pLatestVersion = Me.Versions.FirstOrDefault.Version
                    End If
                Catch ex As Exception
                End Try

            End If
            Return pLatestVersion
        End Get
    End Property

    ''' <summary>
    ''' Serialized with the plugin, unlike the two JsonIgnore properties that are derived from it.
    ''' </summary>
    Property Versions As New ObservableCollection(Of FrameworkPluginVersion)

    Dim _LoadDefault As Boolean = False
    <[ReadOnly](True), Browsable(False)>
    Public Property LoadDefault As Boolean
        Get
            Return Me._LoadDefault
        End Get
        Set(value As Boolean)
            Me._LoadDefault = value
            Me.NotifyChanged("LoadDefault")
        End Set
    End Property

    Dim _Mandatory As Boolean = False
    <[ReadOnly](True), Browsable(False)>
    Public Property Mandatory As Boolean
        Get
            Return Me._Mandatory
        End Get
        Set(value As Boolean)
            Me._Mandatory = value
            Me.NotifyChanged("Mandatory")
        End Set
    End Property

    Dim _Visible As Boolean = True
    <[ReadOnly](True), Browsable(False)>
    Public Property Visible As Boolean
        Get
            Return Me._Visible
        End Get
        Set(value As Boolean)
            Me._Visible = value
            Me.NotifyChanged("Visible")
        End Set
    End Property

    ''' <summary>
    ''' A comma-separated list of project type numbers. The default makes the plugin available to
    ''' types 1 and 2.
    ''' </summary>
    Private pAvailableToProjectTypes As String = "1,2"
    <[ReadOnly](True), Description("Available to the type of projects. (1: RPA, 2: RDA, 3: Chatbot)")>
    Public Property AvailableToProjectTypes As String
        Get
            Return Me.pAvailableToProjectTypes
        End Get
        Set(value As String)
            Me.pAvailableToProjectTypes = value
            Me.NotifyChanged("AvailableToProjectTypes")
        End Set
    End Property


    <JsonIgnore()>
    Public ReadOnly Property LatestPluginVersion As FrameworkPluginVersion
        Get
            ' Matches by exact string, so the result is Nothing when LatestVersion is Nothing or
            ' no entry has that text.
            Return Me.Versions.Where(Function(v) v.Version = Me.LatestVersion).FirstOrDefault
        End Get
    End Property


    Public Function Sync(frameworkHost As FrameworkHost, runtimePath As String, pluginVersion As FrameworkPluginVersion) As Boolean
        Me.Status = "Verifying"
        ' Created on demand, unlike the patch sync, which requires its folder to exist already.
        If Not My.Computer.FileSystem.DirectoryExists(runtimePath) Then
            My.Computer.FileSystem.CreateDirectory(runtimePath)
        End If

        If Not My.Computer.FileSystem.DirectoryExists(runtimePath) Then
            Throw New Exception("Runtime folder is not found.")
        End If

        Dim localPluginPath = My.Computer.FileSystem.CombinePath(runtimePath, Me.ID)

        Dim localPluginVersionInstallPath = My.Computer.FileSystem.CombinePath(localPluginPath, pluginVersion.Version)

        ' Example: runtime "C:\rt", ID "abc" and version "..\x" resolve to "C:\rt\x", which is not
        ' strictly under "C:\rt\abc\", so Sync throws. An empty ID resolves to "C:\rt" itself and
        ' is rejected too.
        If Not IsStrictlyWithinFolder(runtimePath, localPluginPath) OrElse Not IsStrictlyWithinFolder(localPluginPath, localPluginVersionInstallPath) Then
            Throw New Exception("Plugin '" & Me.Name & "' has an invalid install path.")
        End If

        If Not My.Computer.FileSystem.DirectoryExists(localPluginPath) Then
            My.Computer.FileSystem.CreateDirectory(localPluginPath)
        End If

        ' Download is tried only when the archive is missing. A False result throws with the
        ' current StatusMessage.
        If Not Me.IsDownloaded(pluginVersion.Signature) AndAlso Not Me.Download(FrameworkBase.GetRepositoryURI(frameworkHost.RepositoryUrl, pluginVersion.Signature), pluginVersion.Signature) Then
            Throw New Exception("Plugin '" & Me.Name & "' could not be downloaded. " & vbCrLf & Me.StatusMessage)
        End If

        ' A download that reports success without leaving the archive ends here with False instead
        ' of an exception.
        If Not Me.IsDownloaded(pluginVersion.Signature) Then
            Me.Status = "Failed"
            Return False
        End If

        If Not Me.IsInstalled(runtimePath, pluginVersion) Then
            Dim installationCanceled = False
            ' This is the same waiting loop as the patch sync. In every case but Cancel, Install
            ' runs next.
            While My.Computer.FileSystem.FileExists(localPluginVersionInstallPath & "\_plugin.install") AndAlso My.Computer.FileSystem.ReadAllText(localPluginVersionInstallPath & "\_plugin.install").Contains(Me.ID) AndAlso installationCanceled = False
                If Process.GetCurrentProcess().ProcessName.Equals("SOLDEREX.RPA.HOST") Then
                    If SoftwareUpdater.IsApplicationOpen() Then
                        Dim dResult = MessageBox.Show("An update is found for the current runtime. Please close existing instances of STUDIO/ROBOT to proceed with update process.", "Installation Warning", MessageBoxButtons.RetryCancel, MessageBoxIcon.Information)
                        If dResult = DialogResult.Cancel Then
                            installationCanceled = True
                        End If
                    Else
                        Exit While
                    End If
                ElseIf Process.GetCurrentProcess().ProcessName.Equals("SOLDEREX.RPA.STUDIO") Then
                    MessageBox.Show("Plugin has been downloaded. Please close all your STUDIO/ROBOT instances for it to continue with installation.", "Installation Alert", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit While
                Else
                    Exit While
                End If
                System.Threading.Thread.Sleep(1000)
            End While

            If installationCanceled Then
                Throw New Exception("Installation was canceled.")
            End If

            Me.Install(runtimePath, pluginVersion)
        End If

        ' The return value of Install is not used; success is decided by reading the marker again
        ' here.
        If Not Me.IsInstalled(runtimePath, pluginVersion) Then
            Me.Status = "Failed"
            Return False
        End If

        Me.Status = "Installed"

        ' Patches are handled one at a time in list order. The first missing or failing patch
        ' returns False and leaves earlier ones installed, and an empty References list returns
        ' True.
        For Each dep In pluginVersion.References
            ' When several dependencies share the ID, the first one wins.
            Dim dep_patch = frameworkHost.Dependencies.Where(Function(d) d.ID.Equals(dep.ID)).FirstOrDefault
            If dep_patch Is Nothing Then
                Me.Status = "Failed"
                Me.StatusMessage = "Patch '" & dep.ID & "' of plugin '" & Me.Name & "' could not be found."
                Return False
            End If

            Try
                ' A fresh plugin Install deletes the version folder, marker included, so every
                ' referenced patch is then installed again.
                If Not dep_patch.IsInstalled(localPluginVersionInstallPath) Then
                    ' Attached only for this patch, so its install and message events are
                    ' re-raised as this plugin's own events.
                    AddHandler dep_patch.OnDownload, AddressOf On_Download
                    AddHandler dep_patch.OnInstalltion, AddressOf On_Installtion
                    AddHandler dep_patch.OnMessage, AddressOf On_Message
                    dep_patch.Sync(frameworkHost.RepositoryUrl, runtimePath, Me, localPluginVersionInstallPath)


                    If dep_patch.IsInstalled(localPluginVersionInstallPath) Then
                        dep_patch.Status = "Installed"
                        ' The reference record, not the patch, carries the installed flag and
                        ' date.
                        dep.Installed = True
                        dep.InstalledDate = DateTime.Now
                    Else
                        Return False
                    End If
                Else
                    dep_patch.Status = "Installed"
                End If
            Catch ex As Exception
                dep_patch.Status = "Failed"
                dep_patch.StatusMessage = "Failed to install patch ('" & Me.Name & "'). " & ex.Message
                Return False
            Finally
                RemoveHandler dep_patch.OnDownload, AddressOf On_Download
                RemoveHandler dep_patch.OnInstalltion, AddressOf On_Installtion
                RemoveHandler dep_patch.OnMessage, AddressOf On_Message
            End Try
        Next

        Return True
    End Function

    Protected Friend Function Install(runtimePath As String, pluginVersion As FrameworkPluginVersion) As Boolean
        Me.Status = "Installing"
        RaiseEvent OnInstalltion("Installing " & Me.Name & " " & pluginVersion.Version)
        Dim asset = Me.GetFilePath(pluginVersion.Signature)
        ' Built by plain concatenation with "\", the same way IsInstalled and Refresh build this
        ' path.
        Dim destination As String = runtimePath & "\" & Me.ID & "\" & pluginVersion.Version

        Dim pluginFolder As String = runtimePath & "\" & Me.ID
        If Not IsStrictlyWithinFolder(runtimePath, pluginFolder) OrElse Not IsStrictlyWithinFolder(pluginFolder, destination) Then
            Throw New Exception("Plugin '" & Me.Name & "' has an invalid install path.")
        End If

        ' Without the archive file nothing is touched and False is returned.
        If My.Computer.FileSystem.FileExists(asset) Then
            Dim dInfo As New System.IO.DirectoryInfo(destination)
            If dInfo.Exists Then
                ' The whole version folder is deleted first, so stale files, the old marker and
                ' any patches extracted into it are gone before unpacking.
                dInfo.Delete(True)
            End If
            ' A new DirectoryInfo is needed because Exists reflects the state when the object was
            ' built, not the deletion just done.
            dInfo = New System.IO.DirectoryInfo(destination)
            If Not dInfo.Exists() Then
                dInfo.Create()
                dInfo = New System.IO.DirectoryInfo(destination)
            End If
            If dInfo.Exists Then
                Using zip As SOLDEREX.RPA.LIB.ZIP.ZipFile = New SOLDEREX.RPA.LIB.ZIP.ZipFile(asset)
                    zip.ExtractExistingFile = SOLDEREX.RPA.LIB.ZIP.ExtractExistingFileAction.OverwriteSilently
                    zip.ExtractAll(destination)
                End Using
                My.Computer.FileSystem.WriteAllText(destination & "\_plugin.install", Me.ID & ":" & Utils.GetChecksumBuffered(asset) & Environment.NewLine, True)
                ' Installed and InstalledDate follow the marker check, so a checksum that differs
                ' from Signature leaves Installed False.
                pluginVersion.Installed = Me.IsInstalled(runtimePath, pluginVersion)
                If pluginVersion.Installed Then
                    pluginVersion.InstalledDate = DateTime.Now
                End If

                Return pluginVersion.Installed
            End If

        End If
        Return False
    End Function

    ''' <summary>
    ''' Only marks what is found on disk; it never downloads, installs or sets anything back to
    ''' False.
    ''' </summary>
    Public Sub Refresh(frameworkHost As FrameworkHost, runtimePath As String, pluginVersion As FrameworkPluginVersion)
        If Me.IsInstalled(runtimePath, pluginVersion) Then
            pluginVersion.Installed = True
            Me.Status = "Installed"
            For Each dep In pluginVersion.References
                Dim dep_patch = frameworkHost.Dependencies.Where(Function(d) d.ID.Equals(dep.ID)).FirstOrDefault

                ' A missing dependency or a patch that is not installed is skipped without error.
                If Not dep_patch Is Nothing AndAlso dep_patch.IsInstalled(runtimePath & "\" & Me.ID & "\" & pluginVersion.Version) Then
                    dep_patch.Status = "Installed"
                End If
            Next
        End If
    End Sub

    Public Function IsAnyVersionInstalled(runtimePath As String) As Boolean
        ' True as soon as one version's marker matches; False for an empty Versions list.
        Return Me.Versions.Any(Function(v) Me.IsInstalled(runtimePath, v))
    End Function

    Public Function IsInstalled(runtimePath As String, pluginVersion As FrameworkPluginVersion) As Boolean
        Dim localPluginVersionInstallPath = runtimePath & "\" & Me.ID & "\" & pluginVersion.Version

        Dim localPluginPath = localPluginVersionInstallPath & "\"
        ' Needs a valid signature and a marker containing the plugin ID, a colon and the version's
        ' Signature.
        If Me.IsValidSignature(pluginVersion.Signature) AndAlso My.Computer.FileSystem.FileExists(localPluginPath & "\_plugin.install") Then
            Return My.Computer.FileSystem.ReadAllText(localPluginPath & "\_plugin.install").Contains(Me.ID & ":" & pluginVersion.Signature)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Strict: the length test rejects a path equal to the base. Example: "C:\rt" against "C:\rt\"
    ''' gives two equal strings of "C:\rt\", so False. "C:\rt\abc" becomes "C:\rt\abc\", which is
    ''' longer and carries the prefix, so True.
    ''' </summary>
    Private Shared Function IsStrictlyWithinFolder(baseFolder As String, path As String) As Boolean
        Dim separators = {System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar}
        Dim root = System.IO.Path.GetFullPath(baseFolder).TrimEnd(separators) & System.IO.Path.DirectorySeparatorChar
        Dim full = System.IO.Path.GetFullPath(path).TrimEnd(separators) & System.IO.Path.DirectorySeparatorChar
        Return full.Length > root.Length AndAlso full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Sync points each patch's OnInstalltion here, so patch messages reach listeners of this
    ''' plugin.
    ''' </summary>
    Protected Friend Sub On_Installtion(ByVal Message As String)
        RaiseEvent OnInstalltion(Message)
    End Sub

    ''' <summary>
    ''' Sync points each patch's OnMessage here in the same way.
    ''' </summary>
    Protected Friend Sub On_Message(ByVal msg As String)
        RaiseEvent OnMessage(msg)
    End Sub

End Class
