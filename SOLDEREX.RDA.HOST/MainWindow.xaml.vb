' Runs a splash window that makes sure a connection profile exists, loads the host configuration,
' syncs the runtime plugin and then starts the robot executable. Control passes through a chain of
' BackgroundWorkers: Loaded starts the load worker, its completion calls StartRDA, the sync
' worker's completion calls LaunchRDA, and the launch worker's completion shuts the application
' down. Each worker reports back through shared fields (loadedHost, the local messageFromWorker
' strings, isLaunching, isRetryToSync) and through the bound splashUI model. After a failure the
' profile dialog opens again, and confirming it starts the whole chain over by calling
' MainWindow_Loaded directly.
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports SOLDEREX.COMMON.LOG
Imports SOLDEREX.RPA.INSTALL
Imports SOLDEREX.RPA.CONFIG.LIB
Imports SOLDEREX.RPA.SPLASH

Public Class MainWindow
    ''' <summary>
    ''' Per-user data folder, created on each load if it is missing.
    ''' </summary>
    Private _appDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\ServiceNowRPA"
    ''' <summary>
    ''' Filled by the load worker, first from the local JSON file and then from the remote
    ''' configuration. StartRDA and its workers read it.
    ''' </summary>
    Private WithEvents loadedHost As FrameworkHost = Nothing
    Dim splashUI As SplashScreenModel = New SplashScreenModel()
    ''' <summary>
    ''' Stops LaunchRDA from starting twice, and stops the sync completion handler from closing the
    ''' window while a launch is running.
    ''' </summary>
    Private isLaunching As Boolean = False
    ''' <summary>
    ''' Set only when the user confirms the dialog after a sync failure, so that the completion
    ''' handler does not close the window the retry is using. StartRDA clears it on entry.
    ''' </summary>
    Private isRetryToSync As Boolean = False
    Public Sub New()
        InitializeComponent()
        Try
            ' The dialog is skipped when a default profile exists or exactly one profile is
            ' configured.
            If Not GlobalConfiguration.HasDefaultProfile Then
                If GlobalConfiguration.Current.OrchestratorProfiles.Count = 0 OrElse GlobalConfiguration.Current.OrchestratorProfiles.Count > 1 Then
                    Dim dialog As Window = New OrchestratorAuthSelectorDialog(True) With {
                        .WindowStartupLocation = WindowStartupLocation.CenterScreen
                   }
                    dialog.ShowDialog()
                    ' DialogResult is a nullable Boolean. If the dialog closes without setting it,
                    ' Not gives Nothing, If treats that as False, and construction continues.
                    If Not dialog.DialogResult Then
                        ' The window is not shown yet: closing it here would make the startup
                        ' Show throw, so the launcher exits instead.
                        Environment.Exit(0)
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure while choosing a profile is only logged, and the window is still built.
            Logger.Write(ex, "An exception in load connection manager dialog.")
        End Try
    End Sub

    Private Sub MainWindow_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        ' Lets the user move the window by pressing the left button anywhere on it.
        If e.ChangedButton = MouseButton.Left Then
            DragMove()
        End If
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Logger.Write("Runtime selecton dialog loaded.", LogMsgType.Info)
            Dim messageFromWorker As String = Nothing
            If Not My.Computer.FileSystem.DirectoryExists(Me._appDataFolder) Then
                My.Computer.FileSystem.CreateDirectory(Me._appDataFolder)
            End If
            'Update Proxy configuration
            GlobalConfiguration.Current.Proxy.SetProxy()

            ' The model is bound before the worker starts, so progress text set later from the
            ' workers reaches the window.
            Me.DataContext = splashUI
            splashUI.ShowAnimation = True
            splashUI.ShowProgress = True
            splashUI.Message = "Loading..."

            Dim loadWorker = New BackgroundWorker()
            ' Runs off the UI thread. It reports back only through loadedHost and
            ' messageFromWorker, which the completion handler reads after DoWork finishes.
            AddHandler loadWorker.DoWork,
                Sub(s1, e1)
                    Try
                        ' A retry may have picked another profile, so the previous host is dropped.
                        Me.loadedHost = Nothing
                        Dim currentHostUrl As String = GlobalConfiguration.CurrentHostUrl
                        ' Returning here leaves loadedHost as Nothing, so the completion handler
                        ' reports a connection failure.
                        If String.IsNullOrEmpty(currentHostUrl) Then
                            Logger.Write("No profile found in connection manager.", LogMsgType.Warning)
                            MessageBox.Show("No profile found in connection manager.", "Warning", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            Return
                        End If
                        Me.splashUI.InstanceDetails = $"Connecting to {currentHostUrl}"

                        ' The local file acts as a fallback. For example, with no network the
                        ' local copy is used, and when the remote query returns Nothing the local
                        ' copy is kept.
                        Dim localConfigPath = FrameworkHost.GetConfigPath(currentHostUrl)
                        If My.Computer.FileSystem.FileExists(localConfigPath) Then
                            Me.loadedHost = Serializers.JSONFileToObject(Of FrameworkHost)(localConfigPath)
                        Else
                            Logger.Write("No local configuration found.", LogMsgType.Warning)
                        End If
                        If Not String.IsNullOrEmpty(currentHostUrl) Then
                            If My.Computer.Network.IsAvailable Then
                                Me.splashUI.ProgressMessage = $"Querying remote configuration..."
                                Dim config = FrameworkHost.GetRemoteConfig(currentHostUrl)
                                If config IsNot Nothing Then
                                    Me.loadedHost = config
                                End If

                            End If
                        Else
                            Logger.WriteError("No url/endpoint found to check for remote updates.")
                            messageFromWorker = "No url/endpoint found to check for remote updates."
                        End If
                    Catch ex As Exception
                        ' An exception keeps whatever host was loaded before it, so a local
                        ' configuration can still be used.
                        Logger.Write(ex, "An exception occured while checking for remote updates.")
                    End Try
                End Sub

            AddHandler loadWorker.RunWorkerCompleted,
               Sub(s2, e2)
                   Me.splashUI.ShowAnimation = False
                   If Me.loadedHost Is Nothing Then
                       messageFromWorker = "Connection failed. Verify if the RPA Plugins are available in the ServiceNow instance."
                   End If
                   ' When OpenWith is set and there is no error, nothing further starts and the
                   ' splash window stays open.
                   If String.IsNullOrEmpty(messageFromWorker) AndAlso Not Application.OpenWith Then
                       StartRDA()
                   End If

                   ' On failure the user can pick another profile. Confirming runs the whole load
                   ' again, and cancelling closes the window.
                   If Not String.IsNullOrEmpty(messageFromWorker) Then
                       MessageBox.Show(messageFromWorker, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                       Dim loginDialog = New OrchestratorAuthSelectorDialog(True) With {
                            .WindowStartupLocation = WindowStartupLocation.CenterScreen
                        }
                       loginDialog.ShowDialog()
                       If Not loginDialog.DialogResult Then
                           Close()
                       Else
                           MainWindow_Loaded(Nothing, Nothing)
                       End If
                   End If
               End Sub

            loadWorker.RunWorkerAsync()
        Catch ex As Exception
            Logger.Write(ex, "An exception in runtime load dialog.")
            MessageBox.Show("An error while trying to load configuration. " + ex.Message, "ERROR", MessageBoxButton.OK, MessageBoxImage.Error)
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Needs loadedHost to be non-Nothing, which the load completion handler checks before calling
    ''' this.
    ''' </summary>
    Private Sub StartRDA()
        Me.isRetryToSync = False
        Dim messageFromWorker As String = Nothing
        If Not My.Computer.FileSystem.DirectoryExists(loadedHost.RuntimePath) Then

            My.Computer.FileSystem.CreateDirectory(loadedHost.RuntimePath)
        End If
        If My.Computer.FileSystem.DirectoryExists(loadedHost.RuntimePath) Then
            ' A missing plugin ID does not stop the sync. The message is shown after the sync
            ' finishes, unless a sync exception replaces it.
            If String.IsNullOrEmpty(loadedHost.RDAPluginID) Then
                messageFromWorker = $"ServiceNow {My.Resources.RDATitle} plugin could not be found."
            End If

            ' Progress handlers are attached only for the length of the sync and are removed in
            ' the completion handler, so a retry does not add duplicate subscriptions.
            AddHandler loadedHost.OnDownload, AddressOf On_Download


            AddHandler loadedHost.OnInstalltion, AddressOf On_Installtion
            AddHandler loadedHost.OnMessage, AddressOf On_Message

            Me.splashUI.ProgressMessage = $"Checking for plugin updates..."
            Me.splashUI.ShowAnimation = True
            Me.splashUI.ShowProgress = True
            Me.splashUI.IsIndeterminate = True
            ' Gives Nothing when no plugin has the configured ID, in which case only the host
            ' itself is synced.
            Dim rda = loadedHost.Plugins.Where(Function(p) p.ID.Equals(loadedHost.RDAPluginID)).FirstOrDefault()
            If rda IsNot Nothing Then
                AddHandler rda.OnDownload, AddressOf On_Download
                AddHandler rda.OnInstalltion, AddressOf On_Installtion
                AddHandler rda.OnMessage, AddressOf On_Message
            End If

            Dim syncWorker = New BackgroundWorker()
            ' The plugin is synced to its latest version before the host sync runs. An exception
            ' in either step becomes the error message.
            AddHandler syncWorker.DoWork,
                Sub(s1, e1)
                    Try
                        If rda IsNot Nothing Then
                            rda.Sync(loadedHost, loadedHost.RuntimePath, rda.LatestPluginVersion)
                        End If

                        e1.Result = loadedHost.Sync(True)
                    Catch ex As Exception
                        messageFromWorker = ex.Message
                        Logger.Write(ex, "An exception occured while checking for remote updates.")
                    End Try
                End Sub
            AddHandler syncWorker.RunWorkerCompleted,
               Sub(s, e)
                   Me.splashUI.ProgressMessage = ""
                   Me.splashUI.ShowAnimation = False
                   Me.splashUI.ShowProgress = False
                   RemoveHandler loadedHost.OnDownload, AddressOf On_Download
                   RemoveHandler loadedHost.OnInstalltion, AddressOf On_Installtion
                   RemoveHandler loadedHost.OnMessage, AddressOf On_Message

                   If rda IsNot Nothing Then
                       RemoveHandler rda.OnDownload, AddressOf On_Download
                       RemoveHandler rda.OnInstalltion, AddressOf On_Installtion
                       RemoveHandler rda.OnMessage, AddressOf On_Message
                   End If

                   ' The plugin folder is RuntimePath\ID\Version. For example, runtime "C:\rt", ID
                   ' "p1" and version "2.0" give "C:\rt\p1\2.0", which must exist before the
                   ' launch.
                   If String.IsNullOrEmpty(messageFromWorker) Then
                       If My.Computer.FileSystem.DirectoryExists(loadedHost.RuntimePath) Then
                           If rda IsNot Nothing Then
                               Dim pluginPath = Path.Combine(loadedHost.RuntimePath, rda.ID, rda.LatestPluginVersion.Version)
                               If My.Computer.FileSystem.DirectoryExists(pluginPath) Then
                                   LaunchRDA(pluginPath)
                               Else
                                   messageFromWorker = $"ServiceNow {My.Resources.RDATitle} plugin folder could not be found in the runtime."
                               End If
                           Else
                               messageFromWorker = $"ServiceNow {My.Resources.RDATitle} could not be found in the runtime."
                           End If
                       Else
                           messageFromWorker = "Runtime folder could not be found."

                       End If
                   End If
                   ' Every failure path, including the ones found before the sync and during it,
                   ' ends here with the same retry dialog.
                   If Not String.IsNullOrEmpty(messageFromWorker) Then
                       MessageBox.Show(messageFromWorker, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                       Dim dialog = New OrchestratorAuthSelectorDialog(True) With {
                         .WindowStartupLocation = WindowStartupLocation.CenterScreen
                        }
                       dialog.ShowDialog()
                       If Not dialog.DialogResult Then
                           Close()
                       Else
                           Me.isRetryToSync = True
                           Me.MainWindow_Loaded(Nothing, Nothing)
                       End If
                   End If
                   ' The window closes here unless a retry was confirmed above or the robot is
                   ' being launched; the launch worker's completed handler ends the launcher.
                   If Not Me.isRetryToSync AndAlso Not Me.isLaunching Then
                       Close()
                   End If
               End Sub
            syncWorker.RunWorkerAsync()

        Else
            MessageBox.Show("An error creating environment folder.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Close()
        End If
    End Sub

    Sub LaunchRDA(path As String)
        ' Repeated calls while a launch is running are ignored.
        If Not Me.isLaunching Then
            Me.isLaunching = True
            Me.splashUI.ProgressMessage = $"Launching ServiceNow {My.Resources.RDATitle}...."

            Me.splashUI.IsIndeterminate = True

            Dim launchWorker = New BackgroundWorker()


            AddHandler launchWorker.DoWork,
                Sub(s, e)
                    Try
                        ' The robot executable is expected directly inside the plugin folder
                        ' passed in.
                        Dim launchFile = path + "\SOLDEREX.RDA.ROBOT.exe"
                        If My.Computer.FileSystem.FileExists(launchFile) Then
                            Process.Start(launchFile)
                            ' Result is set only when the file exists and Process.Start does not
                            ' throw. Otherwise CBool(Nothing) is False and the error is shown.
                            e.Result = True
                        End If

                    Catch ex As Exception
                        Logger.Write(ex, $"{My.Resources.RDATitle} could not be launched.")

                    End Try
                End Sub
            AddHandler launchWorker.RunWorkerCompleted,
                Sub(s, e)
                    ' A successful start shuts down the whole application. A failure shows an
                    ' error and closes only this window.
                    Me.isLaunching = False
                    Me.splashUI.ProgressMessage = ""
                    Me.splashUI.IsIndeterminate = False
                    Me.splashUI.ShowAnimation = False
                    If CBool(e.Result) Then
                        Application.Current.Shutdown()
                    Else
                        MessageBox.Show($"{My.Resources.RDATitle} could not be launched.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Close()
                    End If
                End Sub
            launchWorker.RunWorkerAsync()
        End If
    End Sub


    ''' <summary>
    ''' Download progress switches the bar to determinate and shows the percentage the host or
    ''' plugin reports.
    ''' </summary>
    Private Sub On_Download(ByVal Message As String, ByVal percent As Integer)
        Me.splashUI.IsIndeterminate = False
        Me.splashUI.Progress = percent
        Me.splashUI.ProgressMessage = Message
    End Sub
    ''' <summary>
    ''' Installation steps have no percentage, so the bar goes back to indeterminate.
    ''' </summary>
    Private Sub On_Installtion(ByVal Message As String)
        Me.splashUI.IsIndeterminate = True
        Me.splashUI.ProgressMessage = Message
    End Sub
    Private Sub On_Message(ByVal msg As String)
        Me.splashUI.ProgressMessage = msg
    End Sub

End Class
