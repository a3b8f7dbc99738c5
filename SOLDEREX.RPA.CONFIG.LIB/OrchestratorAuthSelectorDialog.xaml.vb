' A dialog window where the user picks, adds or edits an orchestrator connection profile, signs in
' with it, chooses a domain when the server returns several, and disconnects. The constructor that
' is used sets the mode. The modes are plain, preset profile with optional auto-login and
' auto-close, save-without-authentication (both buttons read Proceed), and a caller window handle
' used to raise a window after an external-browser login. Login runs either in the embedded
' authControl or in an external browser on a worker thread, whose redirect is caught by a
' CallbackManager. authControl's OnStateChanged then drives the ChangeProfile and LoginSuccess
' steps. State is shared in place through GlobalConfiguration.Current,
' ConnectionManagerViewModel.Current and Orchestrator.Current, and
' GlobalConfiguration.Current.Save persists the profiles.
Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports SOLDEREX.RPA.[LIB].SCHEMAS

Public Class OrchestratorAuthSelectorDialog
    ''' <summary>
    ''' Passed to ProjectTypeInfo.SetProjectType in Loaded; it stays empty unless the projectType
    ''' constructor supplied it.
    ''' </summary>
    Private _projectType As String = String.Empty
    ''' <summary>
    ''' When set, Loaded makes this the selected profile instead of falling back to the default
    ''' profile.
    ''' </summary>
    Private _orchestratorProfile As OrchestratorProfile = Nothing
    ''' <summary>
    ''' Loaded also sets this to True by itself when no profile holds a token and a default profile
    ''' exists, so login starts without a click.
    ''' </summary>
    Private _navigateToLoginOnLoad As Boolean = False
    Private _closeWindowAfterLogin As Boolean = False
    ''' <summary>
    ''' Compared with each returned domain's ID after a successful login; an empty string skips that
    ''' lookup entirely.
    ''' </summary>
    Private _domainId As String = String.Empty
    ''' <summary>
    ''' Switches the dialog into its Proceed mode: Loaded relabels both buttons, and the save
    ''' handlers store the selection and close without requiring a login.
    ''' </summary>
    Private _saveWithOutAuthentication As Boolean = False
    ''' <summary>
    ''' Set when login found domains and the profile had none selected; cleared on ChangeProfile and after
    ''' the domain is saved.
    ''' </summary>
    Private _isDomainExistAfterAuthentication As Boolean = False

    ''' <summary>
    ''' Supplies the default-browser lookup and the call that raises a window after external-browser
    ''' login; every constructor creates one.
    ''' </summary>
    Private _ConnectionManagerHelper As ConnectionManagerHelper
    ''' <summary>
    ''' Holds the launched browser only while LoginWithExternalBrowser runs; its Finally block
    ''' disposes it and resets the field to Nothing.
    ''' </summary>
    Private _browserProcess As Process = Nothing
    ''' <summary>
    ''' Fallback window to raise after external-browser login when this process reports no main
    ''' window handle; IntPtr.Zero means there is none.
    ''' </summary>
    Private _callingProcessMainWindowHandle As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Chains to the projectType overload with an empty string, leaving every mode flag at its
    ''' default.
    ''' </summary>
    Public Sub New()
        MyClass.New(String.Empty)
    End Sub
    Public Sub New(projectType As String)
        MyBase.New()

        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _projectType = projectType

        _ConnectionManagerHelper = New ConnectionManagerHelper
    End Sub

    ''' <summary>
    ''' domainId preselects a domain after login, navigateToLoginOnLoad starts login from Loaded,
    ''' and closeWindowAfterLogin closes the dialog on LoginSuccess.
    ''' </summary>
    Public Sub New(profile As OrchestratorProfile, domainId As String, navigateToLoginOnLoad As Boolean, closeWindowAfterLogin As Boolean)
        MyBase.New()

        InitializeComponent()
        _orchestratorProfile = profile
        _navigateToLoginOnLoad = navigateToLoginOnLoad
        _closeWindowAfterLogin = closeWindowAfterLogin
        _domainId = domainId
        _ConnectionManagerHelper = New ConnectionManagerHelper
    End Sub

    ''' <summary>
    ''' With saveWithOutAuth True the user can save or choose a profile without signing in first.
    ''' </summary>
    Public Sub New(saveWithOutAuth As Boolean)
        MyBase.New()

        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        _saveWithOutAuthentication = saveWithOutAuth
        _ConnectionManagerHelper = New ConnectionManagerHelper
    End Sub
    ''' <summary>
    ''' The handle is kept only for raising a window after external-browser login; otherwise the
    ''' dialog runs in its plain mode.
    ''' </summary>
    Public Sub New(callingProcessMainWindowHandle As IntPtr)
        MyBase.New()

        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _callingProcessMainWindowHandle = callingProcessMainWindowHandle

        _ConnectionManagerHelper = New ConnectionManagerHelper
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        ' Checking HasValue stops this cleanup from running a second time once a result has been
        ' set.
        If Not Me.DialogResult.HasValue Then
            ' Before closing, the list selection moves back to the signed-in profile. A login
            ' still waiting for a domain choice has its tokens revoked by HasDomainAndNotSelected.
            RefreshProfileListViewHasAnyAuthenticatedProfile()
            Me.DialogResult = False
            OrchestratorAPIClient.BaseURL = Nothing
            HasDomainAndNotSelected()
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' There are three branches. After a login that returned domains with none chosen, it saves the
    ''' chosen domain and closes. In save-without-authentication mode it adds or updates the edited
    ''' profile, saves and closes. Otherwise it adds or updates the edited profile, returns to the
    ''' list and saves, but stays open. ValidateProfileName returns True when it has shown an error,
    ''' so each branch stops there with the message visible.
    ''' </summary>
    Private Sub btnAddEditSave_Click(sender As Object, e As RoutedEventArgs)
        HideError()
        If _isDomainExistAfterAuthentication Then
            If ValidateProfileName() Then
                If ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.ListProfiles) Then
                    ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.AddProfile
                    Return
                Else
                    Return
                End If
            Else
                ' Whenever the selected profile has domains, one must be chosen; otherwise an
                ' inline error is shown and nothing is saved.
                If (authControl.lstProfiles.SelectedItem.Domains IsNot Nothing) AndAlso (authControl.lstProfiles.SelectedItem.Domains.Count > 0) Then
                    If (authControl.lstProfiles.SelectedItem.SelectedDomainProfile Is Nothing) Then
                        ShowError("Please select Domain")
                        Exit Sub
                    Else
                        ' A different profile (by ID) with the same URL and the same selected
                        ' domain ID counts as a duplicate. For example, two profiles at one URL
                        ' both set to domain ID 5 are refused. Clearing cmbDomain makes the user
                        ' choose again.
                        If GlobalConfiguration.Current.OrchestratorProfiles.Any(Function(p As OrchestratorProfile)
                                                                                    Return p.ID <> authControl.lstProfiles.SelectedItem.ID AndAlso p.Url = authControl.lstProfiles.SelectedItem.Url AndAlso
                                                                                        p.SelectedDomainProfile IsNot Nothing AndAlso
                                                                                        p.SelectedDomainProfile.ID = authControl.lstProfiles.SelectedItem.SelectedDomainProfile.ID
                                                                                End Function) Then
                            MessageBox.Show("Instance URL and Domain combination already exists.", "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                            authControl.cmbDomain.SelectedItem = Nothing
                            Exit Sub
                        End If
                    End If
                End If

                ' The combo's domain ID becomes the live DomainID before the profile is stored as
                ' selected and saved.
                If Not (authControl.cmbDomain.SelectedItem Is Nothing) Then
                    Orchestrator.Current.DomainID = authControl.cmbDomain.SelectedItem.ID
                End If
                GlobalConfiguration.Current.SelectedOrchestratorProfile = authControl.lstProfiles.SelectedItem
                GlobalConfiguration.Current.Save()

                Me.DialogResult = True
                Me.Close()
                ' Close does not leave the handler, so this reset still runs, and the next Save
                ' click takes a non-domain branch.
                _isDomainExistAfterAuthentication = False
                Return
            End If
        ElseIf Me._saveWithOutAuthentication Then
            If ValidateProfileName() Then
                If ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.ListProfiles) Then
                    ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.AddProfile
                    Return
                Else
                    Return
                End If
            ElseIf ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.AddProfile) OrElse
                        ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.EditProfile) Then
                ' Looks up the edited profile by ID. A profile not yet in the list is appended and
                ' selected. An existing one receives only Name, IsDefaultProfile and
                ' UseExternalBrowser from the edited copy, and its other fields keep their stored
                ' values.
                Dim currentProfile As OrchestratorProfile = Nothing
                If ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile IsNot Nothing AndAlso GlobalConfiguration.Current.OrchestratorProfiles IsNot Nothing AndAlso GlobalConfiguration.Current.OrchestratorProfiles.Count > 0 Then
                    currentProfile = GlobalConfiguration.Current.OrchestratorProfiles.Where(Function(p) p.ID = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile.ID).FirstOrDefault()
                End If
                If currentProfile Is Nothing Then
                    GlobalConfiguration.Current.OrchestratorProfiles.Add(ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile)
                    authControl.lstProfiles.SelectedItem = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile
                    GlobalConfiguration.Current.SelectedOrchestratorProfile = authControl.lstProfiles.SelectedItem
                    currentProfile = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile
                Else
                    currentProfile.Name = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile.Name
                    currentProfile.IsDefaultProfile = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile.IsDefaultProfile
                    currentProfile.UseExternalBrowser = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile.UseExternalBrowser
                End If

                If Not currentProfile Is Nothing Then
                    If currentProfile.IsDefaultProfile Then
                        ' All serves as a loop here: the lambda returns True every time, so every
                        ' profile is visited. Each profile except currentProfile loses its default
                        ' flag. For example, with A as default and B saved as default, A ends with
                        ' IsDefaultProfile False.
                        GlobalConfiguration.Current.OrchestratorProfiles.All(Function(p)
                                                                                 If p.ID <> currentProfile.ID Then
                                                                                     p.IsDefaultProfile = False
                                                                                 End If
                                                                                 Return True
                                                                             End Function)
                    End If
                    GlobalConfiguration.Current.SelectedOrchestratorProfile = currentProfile
                End If
            Else
                ' In ListProfiles state nothing is being edited, so only the list selection is
                ' stored.
                GlobalConfiguration.Current.SelectedOrchestratorProfile = authControl.lstProfiles.SelectedItem
            End If
            GlobalConfiguration.Current.Save()

            ' Close the window.
            Me.DialogResult = True
            Me.Close()
            Return
        Else
            If ValidateProfileName() Then
                If ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.ListProfiles) Then
                    ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.AddProfile
                    Return
                Else
                    Exit Sub
                End If
            Else
                ' The state returns to ListProfiles before the profile is written, and this branch
                ' saves without closing the dialog.
                ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ListProfiles
                Dim currentProfile As OrchestratorProfile = Nothing
                If ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile IsNot Nothing AndAlso GlobalConfiguration.Current.OrchestratorProfiles IsNot Nothing AndAlso GlobalConfiguration.Current.OrchestratorProfiles.Count > 0 Then
                    currentProfile = GlobalConfiguration.Current.OrchestratorProfiles.Where(Function(p) p.ID = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile.ID).FirstOrDefault()
                End If
                ' Same add-or-update rule as the save-without-authentication branch, except a new
                ' profile becomes the configuration's selection only after the default-flag step.
                If currentProfile Is Nothing Then
                    GlobalConfiguration.Current.OrchestratorProfiles.Add(ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile)
                    authControl.lstProfiles.SelectedItem = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile
                    currentProfile = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile
                Else
                    currentProfile.Name = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile.Name
                    currentProfile.IsDefaultProfile = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile.IsDefaultProfile
                    currentProfile.UseExternalBrowser = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile.UseExternalBrowser
                End If

                If Not currentProfile Is Nothing Then
                    If currentProfile.IsDefaultProfile Then
                        GlobalConfiguration.Current.OrchestratorProfiles.All(Function(p)
                                                                                 If p.ID <> currentProfile.ID Then
                                                                                     p.IsDefaultProfile = False
                                                                                 End If
                                                                                 Return True
                                                                             End Function)
                    End If
                    GlobalConfiguration.Current.SelectedOrchestratorProfile = currentProfile
                End If
            End If
            GlobalConfiguration.Current.Save()
        End If
    End Sub

    ''' <summary>
    ''' In Proceed mode, which Loaded sets only with _saveWithOutAuthentication, it stores the
    ''' selection and closes. Otherwise it first offers to drop an existing connection, then starts
    ''' login for the selected profile, either in authControl or through the external browser.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs)
        HideError()
        If Me.btnNext.Content.Equals("Proceed") Then
            If Me._saveWithOutAuthentication Then
                ' While adding a profile, the list selection is not the one to keep, so it is
                ' copied into the configuration only outside AddProfile.
                If Not ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.AddProfile) Then
                    GlobalConfiguration.Current.SelectedOrchestratorProfile = authControl.lstProfiles.SelectedItem
                End If
                GlobalConfiguration.Current.Save()

                ' Close the window.
                Me.DialogResult = True
                Me.Close()
                Return
            End If
        Else
            ' This only checks that some profile holds a token; nothing here tests whether that
            ' token is still accepted.
            Dim HasValidAuthTokens As Boolean = GlobalConfiguration.Current.OrchestratorProfiles.Any(Function(p) p.AuthToken IsNot Nothing)
            If HasValidAuthTokens Then
                Dim msg As String = "Are you sure you want to disconnect from the current connected Instance?"
                Dim result = MessageBox.Show(Me, msg, OrchestratorAPIClient.GetWindowTittle(), MessageBoxButton.OKCancel, MessageBoxImage.Information)

                ' Cancelling the confirmation leaves the connection and every setting as they
                ' were.
                If result <> MessageBoxResult.OK Then
                    Return
                End If

                If HasValidAuthTokens Then
                    ' Only the first profile holding a token is cleared, together with the live
                    ' Orchestrator session fields.
                    GlobalConfiguration.Current.OrchestratorProfiles.Where(Function(s) s.AuthToken IsNot Nothing).FirstOrDefault().AuthToken = Nothing
                    Orchestrator.Current.AuthToken = Nothing
                    Orchestrator.Current.URL = Nothing
                    Orchestrator.Current.ProcessType = Nothing
                    Orchestrator.Current.DomainID = Nothing
                    Orchestrator.Current.IsImpersonationEnabled = False
                End If

                GlobalConfiguration.Current.RaiseOnDisconnect()
            Else
                ' When adding, the list selection is moved back to the configuration's selected
                ' profile before login starts.
                If ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.AddProfile) Then
                    authControl.lstProfiles.SelectedItem = ConnectionManagerViewModel.Current.Configuration.SelectedOrchestratorProfile
                End If
            End If

            ' Without a host URL login cannot start, so the warning is logged and shown and
            ' nothing else happens.
            If String.IsNullOrEmpty(GlobalConfiguration.CurrentHostUrl) Then
                Logger.Write("No profile found in connection manager.", LogMsgType.Warning, False)
                MessageBox.Show("No profile found in connection manager.", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            Dim IsUsingExternalBrowser As Boolean = authControl.lstProfiles.SelectedItem.UseExternalBrowser
            If IsUsingExternalBrowser Then
                Dim authenticalUrl As String = OrchestratorAPIClient.GetAuthenticalUrl(authControl.lstProfiles.SelectedItem.Url, authControl.lstProfiles.SelectedItem.UseExternalBrowser)
                ' The external-browser flow blocks for up to 60 seconds waiting for the redirect,
                ' so it runs on a worker thread to keep the dialog responsive.
                Task.Run(Sub()
                             Me.LoginWithExternalBrowser(authenticalUrl)
                         End Sub)
            Else
                authControl.LoginAsync()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the sign-in URL in a new window of the system default browser and waits for the
    ''' redirect on a local callback. It then hands the redirect URI to authControl.GetAuthtoken and
    ''' raises the application window. A browser name other than the four listed shows a message and
    ''' starts nothing.
    ''' </summary>
    Private Sub LoginWithExternalBrowser(authURL As String)
        Dim defaultBrowser As String
        defaultBrowser = _ConnectionManagerHelper.GetDefaultBrowser()
        Me._browserProcess = New Process()
        Select Case defaultBrowser
            Case "chrome"
                Me._browserProcess.StartInfo.FileName = "chrome.exe"
                Me._browserProcess.StartInfo.Arguments = authURL & " --new-window"
            Case "firefox"
                Me._browserProcess.StartInfo.FileName = "firefox.exe"
                Me._browserProcess.StartInfo.Arguments = "-new-window " & authURL
            Case "iexplore"
                Me._browserProcess.StartInfo.FileName = "iexplore.exe"
                Me._browserProcess.StartInfo.Arguments = authURL
            Case "msedge"
                Me._browserProcess.StartInfo.FileName = "msedge.exe"
                Me._browserProcess.StartInfo.Arguments = authURL & " --new-window"
            Case Else
                ' This runs on a worker thread, so the box owned by the window is shown on its thread.
                Dispatcher.Invoke(Sub()
                                      MessageBox.Show(Me, "No Browser is installed", OrchestratorAPIClient.GetWindowTittle(), MessageBoxButton.OK)
                                  End Sub)
                Exit Sub
        End Select

        Try
            Me._browserProcess.Start()

            ' The state query parameter is read from the sign-in URL and given to the
            ' CallbackManager. If the URL has no state parameter, Trim throws, and the outer Catch
            ' logs it before any wait begins.
            Dim queryDict = HttpUtility.ParseQueryString(New Uri(authURL).Query)
            Dim state As String = queryDict("state").Trim()
            Dim manager = New CallbackManager(state)
            Dim backRPAHubRedirectURL As String = Nothing
            ' Wait(60000) gives the browser sign-in 60 seconds; on timeout it returns False and no
            ' token is requested. An exception from RunServer is logged inside the task and
            ' leaves backRPAHubRedirectURL as Nothing, which also skips the token request.
            If Task.Run(Sub()
                            Try
                                backRPAHubRedirectURL = manager.RunServer(Nothing)
                            Catch ex As Exception
                                Logger.Write(ex, "Error reading authentication data", False)
                            End Try
                        End Sub).Wait(60000) And backRPAHubRedirectURL IsNot Nothing Then
                ' The handle is read before the token request. When this process has no main
                ' window (IntPtr.Zero), the handle from the IntPtr constructor is used instead. If
                ' both are zero, no window is raised.
                Dim currentWindowHandle As IntPtr = Process.GetCurrentProcess().MainWindowHandle
                authControl.GetAuthtoken(New Uri(backRPAHubRedirectURL))
                If currentWindowHandle = IntPtr.Zero Then
                    currentWindowHandle = _callingProcessMainWindowHandle
                End If
                If currentWindowHandle <> IntPtr.Zero Then
                    _ConnectionManagerHelper.BringWindowTop(currentWindowHandle)
                End If
            End If
        Catch ex As Exception
            Logger.Write(ex, "Error reading authentication data", False)
        Finally
            ' Dispose releases only the Process object; the browser window opened for sign-in
            ' keeps running.
            If Me._browserProcess IsNot Nothing Then
                Me._browserProcess.Dispose()
                Me._browserProcess = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when it found a problem and showed it with ShowError. Returns False when the
    ''' profile passes, or when the state is neither AddProfile nor EditProfile, since then no
    ''' profile is checked. The checks run in order and stop at the first failure: empty name, name
    ''' used by another profile, empty URL, URL pattern, then absolute-URI parse.
    ''' </summary>
    Private Function ValidateProfileName() As Boolean
        Dim profile As OrchestratorProfile = Nothing
        If ConnectionManagerViewModel.CurrentConnectionManagerState = ConnectionManagerStates.AddProfile Or ConnectionManagerViewModel.CurrentConnectionManagerState = ConnectionManagerStates.EditProfile Then
            profile = ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile
        End If

        If profile IsNot Nothing Then
            ' The trimmed values are written back to the edited profile, so a name of "  Prod " is
            ' stored as "Prod" even if a later check fails.
            profile.Name = profile.Name.Trim()
            If String.IsNullOrEmpty(profile.Name) Then
                ShowError("Instance name cannot be empty")
                Return True
            ElseIf GlobalConfiguration.Current.OrchestratorProfiles.Any(Function(p As OrchestratorProfile) p.ID <> profile.ID AndAlso p.Name.ToLower().Equals(profile.Name.Trim().ToLower())) Then
                ShowError("Another Instance with same name already exists")
                Return True
            ElseIf String.IsNullOrEmpty(profile.Url) Then
                ShowError("URL name cannot be empty")
                Return True
            End If

            profile.Url = profile.Url.Trim
            ' Define a regular expression for validating a URL
            Dim pattern As String = "^(?:https:\/\/)?[\w.-]+(?:\.[\w\.-]+)+[\w\-\._~:\/?#[\]@!\$&'\(\)\*\+,;=.]+$"

            ' Check if the URL matches the pattern
            If Not Regex.IsMatch(profile.Url, pattern) Then
                ' Invalid URL
                ShowError("Please enter a valid https URL.")
                Return True
            End If

            ' TryCreate with UriKind.Absolute also requires the trimmed text to parse as a
            ' complete absolute URI, which the pattern alone does not ensure.
            Dim uriResult As Uri = Nothing
            Dim result As Boolean = Uri.TryCreate(profile.Url, UriKind.Absolute, uriResult)

            If Not result Then
                ShowError("Please enter a valid URL.")
                Return True
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Outside ListProfiles, the list selection is first copied into the view model's
    ''' configuration. ChangeProfile returns to the profile list, first enforcing the domain choice
    ''' and revoking tokens when a login is left mid domain selection. LoginSuccess queries the
    ''' server's domains and then asks for a domain, validates the stored one, or saves and closes.
    ''' </summary>
    Private Sub authControl_OnStateChanged(state As OrchestratorAuthControl.AuthControlState) Handles authControl.OnStateChanged
        HideError()
        If ConnectionManagerViewModel.CurrentConnectionManagerState <> ConnectionManagerStates.ListProfiles Then
            ConnectionManagerViewModel.Current.Configuration.SelectedOrchestratorProfile = authControl.lstProfiles.SelectedItem
        End If

        Select Case state
            Case OrchestratorAuthControl.AuthControlState.ChangeProfile
                Me._isDomainExistAfterAuthentication = False
                ' Applies only while adding, with a signed-in selected profile and the domain
                ' panel showing, which is the state LoginSuccess leaves when it asks for a domain.
                If ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.AddProfile) And GlobalConfiguration.Current?.SelectedOrchestratorProfile?.AuthToken IsNot Nothing And authControl.domainStackPanel.Visibility = Visibility.Visible Then
                    If ValidateProfileName() Then
                        If ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.ListProfiles) Then
                            ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.AddProfile
                            Return
                        Else
                            Return
                        End If
                    Else
                        If ((authControl.lstProfiles.SelectedItem.Domains IsNot Nothing) AndAlso (authControl.lstProfiles.SelectedItem.Domains.Count > 0)) AndAlso
                            (authControl.lstProfiles.SelectedItem.SelectedDomainProfile Is Nothing) Then
                            ShowError("Please select Domain")
                            Exit Sub
                        End If
                        ' When the selected profile has domains and a token, its tokens are
                        ' revoked and cleared whether or not a domain was chosen.
                        If (GlobalConfiguration.Current.OrchestratorProfiles.Count > 0 AndAlso
                            GlobalConfiguration.Current.SelectedOrchestratorProfile IsNot Nothing AndAlso
                            GlobalConfiguration.Current.SelectedOrchestratorProfile.Domains IsNot Nothing AndAlso
                            (GlobalConfiguration.Current.SelectedOrchestratorProfile.Domains.Any() And
                            GlobalConfiguration.Current.SelectedOrchestratorProfile.AuthToken IsNot Nothing)) Then
                            If GlobalConfiguration.Current.SelectedOrchestratorProfile.SelectedDomainProfile Is Nothing Then
                                OrchestratorAPIClient.RevokeAuthenticationTokens()
                                ConnectionManagerViewModel.ClearAuthTokens(authControl.lstProfiles.SelectedItem)
                            ElseIf (GlobalConfiguration.Current.SelectedOrchestratorProfile.SelectedDomainProfile IsNot Nothing) Then
                                OrchestratorAPIClient.RevokeAuthenticationTokens()
                                ConnectionManagerViewModel.ClearAuthTokens(authControl.lstProfiles.SelectedItem)
                            End If
                        End If
                        authControl.domainStackPanel.Visibility = Visibility.Collapsed
                    End If
                End If
                ' Reached only when validation and the domain check did not return early;
                ' otherwise the dialog keeps its current state.
                ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ListProfiles

            Case OrchestratorAuthControl.AuthControlState.LoginSuccess
                ' Close does not end this handler, so the domain query and saves below still run
                ' after the window has closed.
                If _closeWindowAfterLogin Then
                    Me.DialogResult = True
                    Me.Close()
                End If

                ' GetDomains returns Object, and the case is picked by exact runtime type. Nothing
                ' means no domain data. The other two cases are a GraphQLErrorModel collection and
                ' a DomainModel collection. Any other type does nothing.
                Dim domainResponse As Object = OrchestratorAPIClient.GetDomains(authControl.lstProfiles.SelectedItem.AuthToken)
                If domainResponse Is Nothing Then
                    ' no Domain section
                ElseIf domainResponse.[GetType]() Is GetType(ObservableCollection(Of GraphQLErrorModel)) Then
                    Dim errors As ObservableCollection(Of GraphQLErrorModel) = CType(domainResponse, ObservableCollection(Of GraphQLErrorModel))
                    Dim msg As String = String.Empty
                    Dim errorType As String = String.Empty
                    ' All error messages are joined one per line, and the caption is the errorType
                    ' of the last error. For example, two errors give a two-line message titled
                    ' with the second error's type.
                    For Each e As GraphQLErrorModel In errors
                        msg += $"{e.message}{Environment.NewLine}"
                        errorType = e.errorType
                    Next
                    MessageBox.Show(Me, msg, errorType, MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf domainResponse.[GetType]() Is GetType(ObservableCollection(Of DomainModel)) Then
                    Dim domains As ObservableCollection(Of DomainModel) = CType(domainResponse, ObservableCollection(Of DomainModel))
                    If domains Is Nothing Then
                        domains = New ObservableCollection(Of DomainModel)
                    End If

                    ' On a first login with no stored domain, the dialog switches to AddProfile on
                    ' this profile and shows the domain panel. It also sets the flag so the Save
                    ' button completes the choice.
                    If authControl.lstProfiles.SelectedItem.SelectedDomainProfile Is Nothing And domains.Count > 0 Then
                        ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.AddProfile
                        ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile = authControl.lstProfiles.SelectedItem
                        authControl.lstProfiles.SelectedItem.Domains = domains
                        authControl.domainStackPanel.Visibility = Visibility.Visible
                        _isDomainExistAfterAuthentication = True
                    ElseIf (authControl.lstProfiles.SelectedItem.SelectedDomainProfile IsNot Nothing And domains.Count > 0) Then
                        If (authControl.lstProfiles.SelectedItem.SelectedDomainProfile IsNot Nothing And domains.Count > 0) Then
                            Dim selectedDomain As DomainModel = authControl.lstProfiles.SelectedItem.SelectedDomainProfile
                            ' A stored domain must still appear in the server's list. If it does
                            ' not, the profile's token and the live session are cleared, so the
                            ' user must log in again.
                            If Not IsValidDomain(selectedDomain, domains) Then
                                MessageBox.Show(Me, "Domain " + selectedDomain.Name + " doesn’t exist or you don’t have required access. Please check and try again", "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                                CType(authControl.lstProfiles.SelectedItem, OrchestratorProfile).AuthToken = Nothing
                                Orchestrator.Current.AuthToken = Nothing
                                Orchestrator.Current.URL = Nothing
                                Orchestrator.Current.ProcessType = Nothing
                                Orchestrator.Current.DomainID = Nothing
                                Orchestrator.Current.IsImpersonationEnabled = False
                                ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ListProfiles
                            Else
                                ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ListProfiles
                                If (authControl.lstProfiles.SelectedItem.SelectedDomainProfile IsNot Nothing) Then
                                    Orchestrator.Current.DomainID = authControl.lstProfiles.SelectedItem.SelectedDomainProfile.ID
                                End If

                                GlobalConfiguration.Current.SelectedOrchestratorProfile = authControl.lstProfiles.SelectedItem
                                GlobalConfiguration.Current.Save()
                                OrchestratorAPIClient.BaseURL = Nothing
                                Me.DialogResult = True
                                Me.Close()
                            End If
                        End If
                    Else
                        ' No domains were returned: the profile is saved as selected and the
                        ' dialog closes. DomainID is set only if a domain was stored earlier.
                        ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ListProfiles
                        'DomainID is not set when profile is not selected and validations will pick only  SelectedDomainProfile
                        If (authControl.lstProfiles.SelectedItem.SelectedDomainProfile IsNot Nothing) Then
                            Orchestrator.Current.DomainID = authControl.lstProfiles.SelectedItem.SelectedDomainProfile.ID
                        End If
                        GlobalConfiguration.Current.SelectedOrchestratorProfile = authControl.lstProfiles.SelectedItem
                        GlobalConfiguration.Current.Save()
                        OrchestratorAPIClient.BaseURL = Nothing
                        Me.DialogResult = True
                        Me.Close()
                    End If

                    ' The _domainId given to the constructor selects the matching domain by ID in
                    ' cmbDomain, whichever case ran above.
                    If domains IsNot Nothing AndAlso domains.Count > 0 AndAlso Not String.IsNullOrEmpty(_domainId) Then
                        Dim matchingDomain As DomainModel = domains.Where(Function(d) d.ID = _domainId).FirstOrDefault()
                        If matchingDomain IsNot Nothing Then
                            authControl.cmbDomain.SelectedItem = matchingDomain
                            GlobalConfiguration.Current.SelectedOrchestratorProfile.SelectedDomainProfile.ID = _domainId
                        End If
                    End If

                    ' Every domain-collection response ends with another save and a cleared
                    ' BaseURL, even when a branch above already did both.
                    GlobalConfiguration.Current.Save()
                    OrchestratorAPIClient.BaseURL = Nothing
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Used on cancel and window close. If any profile is signed in, the first profile with a token
    ''' becomes the selection in both the view model and the list, and the view returns to
    ''' ListProfiles.
    ''' </summary>
    Private Sub RefreshProfileListViewHasAnyAuthenticatedProfile()
        If (ConnectionManagerViewModel.HasAnyAuthenticatedProfile = True) Then
            Dim authenticatedProfile As OrchestratorProfile = GlobalConfiguration.Current.OrchestratorProfiles.Where(Function(s) s.AuthToken IsNot Nothing).FirstOrDefault()
            ConnectionManagerViewModel.Current.Configuration.SelectedOrchestratorProfile = authenticatedProfile
            authControl.lstProfiles.SelectedItem = ConnectionManagerViewModel.Current.Configuration.SelectedOrchestratorProfile
            ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ListProfiles
        End If
    End Sub
    ''' <summary>
    ''' Returns True when a domain with the same ID is in the server list. Returns False for an
    ''' empty list, a Nothing domain, no match, or any exception. A match with a different name
    ''' renames the stored domain; for example, stored ID 7 "Old" against server ID 7 "New" leaves
    ''' "New" and returns True.
    ''' </summary>
    Private Function IsValidDomain(ByVal selectedDomainProfile As DomainModel, domains As ObservableCollection(Of DomainModel)) As Boolean
        Try
            If (domains.Count > 0 AndAlso selectedDomainProfile IsNot Nothing) Then
                Dim serverDomain As DomainModel = domains.Where(Function(d) d.ID = selectedDomainProfile.ID).FirstOrDefault()
                If Not serverDomain Is Nothing AndAlso Not selectedDomainProfile.Name.Equals(serverDomain.Name) Then
                    authControl.lstProfiles.SelectedItem.SelectedDomainProfile.Name = serverDomain.Name
                End If
                Return Not serverDomain Is Nothing
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The single inline error line; the button handlers call HideError first, so only the latest
    ''' message shows.
    ''' </summary>
    Private Sub ShowError(msg As String)
        txtError.Text = msg
        txtError.Visibility = Visibility.Visible
    End Sub

    Private Sub HideError()
        txtError.Text = String.Empty
        txtError.Visibility = Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' In Proceed mode it binds to the configuration, selects its profile and relabels both
    ''' buttons. Otherwise it applies the project type and chooses the starting profile. That is the
    ''' one given to the constructor, or the default profile with automatic login when no profile
    ''' holds a token. With no profiles at all it warns and returns before DataContext is set.
    ''' </summary>
    Private Sub GlassWindow_Loaded(sender As Object, e As RoutedEventArgs)
        If Me._saveWithOutAuthentication Then
            Me.DataContext = GlobalConfiguration.Current
            authControl.lstProfiles.SelectedItem = GlobalConfiguration.Current.SelectedOrchestratorProfile
            btnNext.Content = "Proceed"
            btnAddEditSave.Content = "Proceed"
        Else
            Dim pti As ProjectTypeInfo = New ProjectTypeInfo()
            pti.SetProjectType(_projectType)

            If (Me._orchestratorProfile Is Nothing) Then
                If (GlobalConfiguration.Current.OrchestratorProfiles IsNot Nothing) AndAlso (GlobalConfiguration.Current.OrchestratorProfiles.Count > 0) Then
                    If Not GlobalConfiguration.Current.OrchestratorProfiles.Any(Function(p As OrchestratorProfile) p.AuthToken IsNot Nothing) Then
                        Dim defaultProfile = GlobalConfiguration.Current.OrchestratorProfiles.Where(Function(s) s.IsDefaultProfile).FirstOrDefault()
                        If defaultProfile IsNot Nothing Then
                            GlobalConfiguration.Current.SelectedOrchestratorProfile = defaultProfile
                            _navigateToLoginOnLoad = True
                        End If
                    End If
                Else
                    Dispatcher.Invoke(Sub()
                                          MessageBox.Show("No instance is available to connect.", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                                      End Sub)
                    Return
                End If
            Else
                GlobalConfiguration.Current.SelectedOrchestratorProfile = _orchestratorProfile
            End If

            Me.DataContext = GlobalConfiguration.Current
            authControl.lstProfiles.SelectedItem = GlobalConfiguration.Current.SelectedOrchestratorProfile
            If (GlobalConfiguration.Current.OrchestratorProfiles.Any(Function(p As OrchestratorProfile) p.AuthToken IsNot Nothing)) Then
                Dim authtoken = GlobalConfiguration.Current.SelectedOrchestratorProfile.AuthToken
            End If

            If Me._navigateToLoginOnLoad Then
                ' Calling the handler directly with Nothing arguments works because btnNext_Click
                ' uses neither sender nor e.
                Me.btnNext_Click(Nothing, Nothing)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the list selection into the view model configuration only while some profile is
    ''' signed in; any exception ends the handler without effect.
    ''' </summary>
    Private Sub authControl_OnSelectionChange(selectedItem As Object) Handles authControl.OnSelectionChange
        Try
            If GlobalConfiguration.Current.OrchestratorProfiles.Any(Function(p As OrchestratorProfile) p.AuthToken IsNot Nothing) Then
                If selectedItem IsNot Nothing AndAlso authControl.lstProfiles.SelectedItem IsNot Nothing Then
                    ConnectionManagerViewModel.Current.Configuration.SelectedOrchestratorProfile = authControl.lstProfiles.SelectedItem
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' After confirmation, token revocation is attempted and a failure is only logged, so the local
    ''' token and session fields are still cleared. RaiseOnDisconnect fires after OK even when no
    ''' profile held a token.
    ''' </summary>
    Private Sub btnDisconnect_Click(sender As Object, e As RoutedEventArgs)
        Dim msg As String = "Are you sure you want to disconnect from the current connected Instance?"
        Dim result = MessageBox.Show(Me, msg, OrchestratorAPIClient.GetWindowTittle(), MessageBoxButton.OKCancel, MessageBoxImage.Information)

        If result <> MessageBoxResult.OK Then
            Return
        End If

        If GlobalConfiguration.Current.OrchestratorProfiles.Any(Function(p As OrchestratorProfile) p.AuthToken IsNot Nothing) Then
            Try
                OrchestratorAPIClient.RevokeAuthenticationTokens()
            Catch ex As Exception
                Logger.Write(ex, "RevokeAuthToken", False)
            End Try

            GlobalConfiguration.Current.OrchestratorProfiles.Where(Function(s) s.AuthToken IsNot Nothing).FirstOrDefault().AuthToken = Nothing
            Orchestrator.Current.AuthToken = Nothing
            Orchestrator.Current.URL = Nothing
            Orchestrator.Current.ProcessType = Nothing
            Orchestrator.Current.DomainID = Nothing
            Orchestrator.Current.IsImpersonationEnabled = False
            authControl.ClearBrowser()
            authControl.lstProfiles.SelectedItem = ConnectionManagerViewModel.Current.Configuration.SelectedOrchestratorProfile
        End If

        GlobalConfiguration.Current.RaiseOnDisconnect()
    End Sub
    ''' <summary>
    ''' The password is copied only when the override box is checked. The configuration is saved
    ''' either way, and the window closes without setting DialogResult.
    ''' </summary>
    Private Sub btnProxy_Click(sender As Object, e As RoutedEventArgs)
        If authControl.chkOverridePassword.IsChecked.GetValueOrDefault Then
            GlobalConfiguration.Current.Proxy.SecurePassword = authControl.txtPassword.SecurePassword
        End If

        GlobalConfiguration.Current.Save()
        MessageBox.Show(Me, "Your changes were saved successfully.", "Success", MessageBoxButton.OK, MessageBoxImage.Information)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Same cleanup as Cancel, except DialogResult and BaseURL are left unchanged.
    ''' </summary>
    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        RefreshProfileListViewHasAnyAuthenticatedProfile()
        HasDomainAndNotSelected()
        Close()
    End Sub
    ''' <summary>
    ''' DragMove lets the window be moved by its body. In WPF it must be called while the left mouse
    ''' button is down, which this mouse-down handler ensures.
    ''' </summary>
    Private Sub Drag(ByVal sender As Object, e As MouseButtonEventArgs)
        OnMouseLeftButtonDown(e)
        DragMove()
    End Sub
    ''' <summary>
    ''' When the selected profile has domains and the domain panel is still showing, no domain has
    ''' been chosen for the login yet, so its tokens are revoked and cleared before the dialog
    ''' closes.
    ''' </summary>
    Private Sub HasDomainAndNotSelected()
        Dim selectedProfileHasDomains = (GlobalConfiguration.Current.OrchestratorProfiles.Count > 0 AndAlso
                                         GlobalConfiguration.Current.SelectedOrchestratorProfile IsNot Nothing AndAlso
                                         GlobalConfiguration.Current.SelectedOrchestratorProfile.Domains IsNot Nothing AndAlso
                                         GlobalConfiguration.Current.SelectedOrchestratorProfile.Domains.Any())
        If (selectedProfileHasDomains AndAlso
            (authControl.domainStackPanel.Visibility = Visibility.Visible)) Then
            OrchestratorAPIClient.RevokeAuthenticationTokens()
            ConnectionManagerViewModel.ClearAuthTokens(authControl.lstProfiles.SelectedItem)
        End If
    End Sub


End Class
