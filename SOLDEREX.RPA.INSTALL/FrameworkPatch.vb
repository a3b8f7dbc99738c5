' Installs one patch archive into a plugin version folder and reports whether it is in place. Sync
' checks that the folder exists and fetches the archive keyed by Signature when it is not yet
' downloaded. It waits for other running instances when the folder's _plugin.install marker
' already mentions this ID, then calls Install. Install unpacks the archive into the folder, or
' into its InstallLocation subfolder, and appends an "ID:checksum" line to that marker.
' IsInstalled reads the marker back, so a patch counts as installed only once a line containing
' "ID:Signature" is present.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports SOLDEREX.RPA.LIB.ZIP
Public Class FrameworkPatch
    Inherits FrameworkBase
    Public Event OnInstalltion(Message As String)
    Public Event OnMessage(msg As String)

    Private pVersion As String
    <[ReadOnly](True)>
    Public Property Version As String
        Get
            Return Me.pVersion
        End Get
        Set(value As String)
            Me.pVersion = value
            Me.NotifyChanged("Version")
        End Set
    End Property

    Private pReleaseDate As Date = Date.Now()
    <[ReadOnly](True)>
    Public Property ReleaseDate As Date
        Get
            Return Me.pReleaseDate
        End Get
        Set(value As Date)
            Me.pReleaseDate = value
            Me.NotifyChanged("ReleaseDate")
        End Set
    End Property

    Private pReleaseNotes As String
    <[ReadOnly](True)>
    Public Property ReleaseNotes As String
        Get
            Return Me.pReleaseNotes
        End Get
        Set(value As String)
            Me.pReleaseNotes = value
            Me.NotifyChanged("ReleaseNotes")
        End Set
    End Property

    Private pSignature As String
    <[ReadOnly](True), Browsable(False)>
    Public Property Signature As String
        Get
            Return Me.pSignature
        End Get
        Set(value As String)
            ' Stored upper-cased, and IsInstalled looks for "ID:" followed by this exact text, so
            ' the checksum written at install must match in this form. Assigning Nothing throws
            ' because ToUpper is called on the value.
            Me.pSignature = value.ToUpper()
            Me.NotifyChanged("Signature")
        End Set
    End Property

    Private pInstallLocation As String
    <[ReadOnly](True), Browsable(False)>
    Public Property InstallLocation As String
        Get
            Return Me.pInstallLocation
        End Get
        Set(value As String)
            ' Relative to the plugin version folder. Empty means the folder itself, and Install
            ' rejects anything that resolves outside it.
            Me.pInstallLocation = value
            Me.NotifyChanged("InstallLocation")
        End Set
    End Property

    Public Sub Sync(repositoryUrl As String, runtimePath As String, plugin As FrameworkPlugin, pluginVersionPath As String)
        Me.Status = "Verifying"

        If Not My.Computer.FileSystem.DirectoryExists(pluginVersionPath) Then
            Throw New Exception("Plugin ('" & plugin.Name & "') folder could not be found.")
        End If

        If Not Me.IsDownloaded(Me.Signature) Then
            If Me.Download(FrameworkBase.GetRepositoryURI(repositoryUrl, Me.Signature), Me.Signature) Then
                Me.IsDownloaded(Me.Signature)
            End If
        End If

        ' Checked again after any download attempt. A missing archive ends the sync with Failed
        ' status rather than an exception.
        If Not Me.IsDownloaded(Me.Signature) Then
            Me.Status = "Failed"
            Me.StatusMessage = "Failed to download"
            Return
        End If

        If Not Me.IsInstalled(pluginVersionPath) Then
            Dim installationCanceled = False
            ' In the host process, while another instance is open the user gets Retry/Cancel and
            ' the check repeats each second, and once none is open the loop ends. The studio shows
            ' a notice once and leaves, and any other process leaves at once. In every case but
            ' Cancel, Install runs next.
            While My.Computer.FileSystem.FileExists(pluginVersionPath & "\_plugin.install") AndAlso My.Computer.FileSystem.ReadAllText(pluginVersionPath & "\_plugin.install").Contains(Me.ID) AndAlso installationCanceled = False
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
                    MessageBox.Show("Patch has been downloaded. Please close all your STUDIO/ROBOT instances for it to continue with installation.", "Installation Alert", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit While
                Else
                    Exit While
                End If
                System.Threading.Thread.Sleep(1000)
            End While
            If installationCanceled Then
                Throw New Exception("Installation was canceled.")
            End If
            Me.Install(pluginVersionPath)
        End If
    End Sub

    Protected Friend Function Install(pluginVersionPath As String) As Boolean
        Me.Status = "Installing"
        RaiseEvent OnInstalltion("Installing " & Me.MaskName & " " & Me.Version)
        If Not My.Computer.FileSystem.DirectoryExists(pluginVersionPath) Then
            Throw New Exception("Plugin folder could not be found. Patch installation was failed.")
        End If
        Dim asset = Me.GetFilePath(Me.Signature)
        If Not My.Computer.FileSystem.FileExists(asset) Then
            Throw New Exception("Patch file does not exists.")
        End If


        Dim destination As String

        If String.IsNullOrEmpty(Me.InstallLocation) Then
            destination = pluginVersionPath
        Else
            destination = My.Computer.FileSystem.CombinePath(pluginVersionPath, Me.InstallLocation)
        End If

        ' Unlike the plugin's strict check, this check lets the destination equal the plugin
        ' folder, which is the empty InstallLocation case.
        If Not IsWithinFolder(pluginVersionPath, destination) Then
            Throw New Exception("Patch install location is outside of the plugin folder. Patch installation was failed.")
        End If

        If Not My.Computer.FileSystem.DirectoryExists(destination) Then
            My.Computer.FileSystem.CreateDirectory(destination)
        End If

        Using zip As SOLDEREX.RPA.LIB.ZIP.ZipFile = New SOLDEREX.RPA.LIB.ZIP.ZipFile(asset)
            ' Files already there, including the plugin's own or those from earlier patches, are
            ' replaced without prompting.
            zip.ExtractExistingFile = SOLDEREX.RPA.LIB.ZIP.ExtractExistingFileAction.OverwriteSilently
            zip.ExtractAll(destination)
        End Using
        ' Appends rather than overwrites, so the marker keeps one line per install next to the
        ' plugin's own line.
        My.Computer.FileSystem.WriteAllText(pluginVersionPath & "\_plugin.install", Me.ID & ":" & Utils.GetChecksumBuffered(asset) & Environment.NewLine, True)
        ' The result comes from re-reading the marker, not from the extraction, so a checksum that
        ' differs from Signature yields False.
        Return Me.IsInstalled(pluginVersionPath)
    End Function

    Protected Friend Function IsInstalled(pluginVersionPath As String) As Boolean
        If Me.IsValidSignature(Me.Signature) AndAlso My.Computer.FileSystem.FileExists(pluginVersionPath & "\_plugin.install") Then
            Return My.Computer.FileSystem.ReadAllText(pluginVersionPath & "\_plugin.install").Contains(Me.ID & ":" & Me.Signature)
        End If
        Return False

    End Function

    ''' <summary>
    ''' Both paths are made absolute, stripped of trailing separators and given exactly one, with
    ''' case ignored. So "C:\a\b" is not inside "C:\a\bc", but "C:\a\b\c" and "C:\a\b" itself are.
    ''' Example: base "C:\rt\p\1.0" with InstallLocation "..\x" resolves to "C:\rt\p\x\", which
    ''' lacks the prefix "C:\rt\p\1.0\", so Install throws.
    ''' </summary>
    Private Shared Function IsWithinFolder(baseFolder As String, path As String) As Boolean
        Dim separators = {System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar}
        Dim root = System.IO.Path.GetFullPath(baseFolder).TrimEnd(separators) & System.IO.Path.DirectorySeparatorChar
        Dim full = System.IO.Path.GetFullPath(path).TrimEnd(separators) & System.IO.Path.DirectorySeparatorChar
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A Visual Basic event can be raised only from inside its own class, so these methods let code
    ''' outside the class raise the patch's events.
    ''' </summary>
    Protected Friend Sub On_Installtion(ByVal Message As String)
        RaiseEvent OnInstalltion(Message)
    End Sub

    Protected Friend Sub On_Message(ByVal msg As String)
        RaiseEvent OnMessage(msg)
    End Sub
End Class
