' Provides a WPF user control that lists instance profiles, lets the user add and check them, and
' signs in through an embedded WebBrowser. LoginAsync replaces the shared browser, builds an
' authorization URL from the selected profile and navigates to it. Each Navigating event passes
' the target URI to GetAuthtoken, which asks OrchestratorAPIClient.OnAuthCallback for a token.
' When a token comes back, it is copied onto the selected profile and into Orchestrator.Current,
' and OnStateChanged reports LoginSuccess. The isConnected flag and the ConnectionManagerViewModel
' state are shared across these handlers and decide which view is shown.
Imports SOLDEREX.RPA.LIB.SCHEMAS
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Resources

Partial Public Class OrchestratorAuthControl
    Inherits UserControl

    ''' <summary>
    ''' Set to True once a token arrives, and reset by LoginAsync before each attempt; LoadComplete
    ''' returns to the Login state only while it is False.
    ''' </summary>
    Private isConnected As Boolean = False

    Private Shared HOST_SOURCE_NAME As String = "ServiceNow Instance"
    Public Shared APP_NAME As String = ""
    ''' <summary>
    ''' Shared, so every instance of the control uses the same browser; ClearBrowser disposes it and
    ''' LoginAsync replaces it.
    ''' </summary>
    Private Shared authBrowser As WebBrowser = Nothing

    Private Property CompanyAppName() As String
        Get
            ' Appends "- " and APP_NAME to the fixed prefix only when APP_NAME is set; for
            ' example, "Sales" yields the prefix followed by "- Sales", with no space before the
            ' dash. The setter writes the shared field, so the value changes for all instances.
            Return "ServiceNow" & If(String.IsNullOrEmpty(APP_NAME), "", "- " & APP_NAME)
        End Get

        Set(ByVal value As String)
            APP_NAME = value
        End Set
    End Property
    Public Event OnSelectionChange(ByVal selectedItem As Object)

    Public Enum AuthControlState
        ChangeProfile
        LoginSuccess
    End Enum

    Public Event OnStateChanged(ByVal state As AuthControlState)

    Private Sub Window_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        ' Shows a fixed mask instead of the stored secure password, and only when a non-empty one
        ' exists.
        If GlobalConfiguration.Current.Proxy.SecurePassword IsNot Nothing AndAlso GlobalConfiguration.Current.Proxy.SecurePassword.Length > 0 Then
            txtPassword.Password = "********"
        End If

        ' An in-progress Login state is kept; any other state falls back to the profile list.
        If Not ConnectionManagerViewModel.Current.ConnectionManagerState.Equals(ConnectionManagerStates.Login) Then
            ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ListProfiles
        End If

        ' With no profiles at all, an empty selected profile is staged and the view jumps to
        ' AddProfile, so the user must create one first.
        If GlobalConfiguration.Current.OrchestratorProfiles.Count = 0 Then
            Dim profile As New OrchestratorProfile() With {.ID = Guid.NewGuid.ToString(), .Name = "", .Url = "", .IsSelected = True}
            ConnectionManagerViewModel.Current.AddOrEditOrchestratorProfile = profile
            ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.AddProfile
        End If
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Clearing first makes the later assignment a real change, so SelectionChanged fires
            ' for the new profile.
            lstProfiles.SelectedItem = Nothing
            ' A fresh GUID keeps IDs distinct, which ValidateSelectedProfile relies on to tell the
            ' edited profile apart from the others.
            Dim newProfile As New OrchestratorProfile() With {.ID = Guid.NewGuid.ToString(), .Name = "New ServiceNow Instance", .Url = "https://YourServiceNowInstanceUrl.com", .IsSelected = True}
            GlobalConfiguration.Current.OrchestratorProfiles.Add(newProfile)
            lstProfiles.SelectedItem = newProfile
        Catch ex As Exception
            MessageBox.Show(("An error while creating a profile. " & ex.Message), "ERROR", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' WinINet option passed with a null handle and buffer to end the current browser session, so
    ''' the next sign-in does not reuse the previous one.
    ''' </summary>
    Const INTERNET_OPTION_END_BROWSER_SESSION As Integer = 42

    <DllImport("wininet.dll", SetLastError:=True)>
    Private Shared Function InternetSetOption(ByVal hInternet As IntPtr, ByVal dwOption As Integer, ByVal lpBuffer As IntPtr, ByVal lpdwBufferLength As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Runs synchronously despite its name, and does nothing when no profile is selected. The old
    ''' browser is disposed before a new one is built, and handlers are attached before navigation
    ''' so the first Navigating event is seen.
    ''' </summary>
    Public Sub LoginAsync()
        If lstProfiles.SelectedItem IsNot Nothing Then
            ClearBrowser()
            browserPanel.Children.Clear()
            ' Writes the running executable's name under the per-user browser emulation key before
            ' the WebBrowser is created.
            Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", AppDomain.CurrentDomain.FriendlyName, &H2711)
            authBrowser = New WebBrowser
            AddHandler authBrowser.Navigating, AddressOf Webbrowser_Navigating
            AddHandler authBrowser.Navigated, AddressOf webBrowser_Navigated
            AddHandler authBrowser.LoadCompleted, AddressOf webBrowser_LoadComplete
            browserPanel.Children.Add(authBrowser)
            ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.Login
            Dim authUrl As String = OrchestratorAPIClient.GetAuthenticalUrl(DirectCast(lstProfiles.SelectedItem, OrchestratorProfile).Url, DirectCast(lstProfiles.SelectedItem, OrchestratorProfile).UseExternalBrowser)
            InternetSetOption(IntPtr.Zero, INTERNET_OPTION_END_BROWSER_SESSION, IntPtr.Zero, 0)
            ' Reset before navigating so that LoadComplete treats this attempt as not yet signed
            ' in.
            isConnected = False
            authBrowser.Navigate(authUrl)
        End If
    End Sub

    Public Sub HideScriptErrors(ByVal wb As WebBrowser, ByVal Hide As Boolean)
        ' Reads the WebBrowser's non-public ActiveX field by reflection and sets its Silent
        ' property; if the field is missing or still null, nothing happens.
        Dim browserField As FieldInfo = GetType(WebBrowser).GetField("_axIWebBrowser2", BindingFlags.Instance Or BindingFlags.NonPublic)
        If browserField IsNot Nothing Then
            Dim activeXBrowser As Object = browserField.GetValue(wb)
            If activeXBrowser IsNot Nothing Then
                activeXBrowser.GetType.InvokeMember("Silent", BindingFlags.SetProperty, Nothing, activeXBrowser, New Object() {Hide})
            End If
        End If
    End Sub

    Private Sub webBrowser_Navigated(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs)
        Dim browser As WebBrowser = TryCast(sender, WebBrowser)
        HideScriptErrors(browser, True)
    End Sub

    Private Sub webBrowser_LoadComplete(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs)
        ' Page loads show the Login view again, undoing the progress ring set in GetAuthtoken, but
        ' only while no token has been received.
        If Not isConnected Then
            ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.Login
        End If

        SetOptimalZoomLevel(sender)

        Dim browser As WebBrowser = TryCast(sender, WebBrowser)
        HideScriptErrors(browser, True)
    End Sub

    ''' <summary>
    ''' Handlers are removed with the same delegates so a discarded browser can no longer reach
    ''' GetAuthtoken. The forced collections, with finalizers run in between, happen even when there
    ''' is no browser.
    ''' </summary>
    Public Sub ClearBrowser()
        If authBrowser IsNot Nothing Then
            RemoveHandler authBrowser.Navigating, AddressOf Webbrowser_Navigating
            RemoveHandler authBrowser.Navigated, AddressOf webBrowser_Navigated
            RemoveHandler authBrowser.LoadCompleted, AddressOf webBrowser_LoadComplete
            authBrowser.Dispose()
            authBrowser = Nothing
        End If
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    Private Sub SetOptimalZoomLevel(sender As Object)
        Try
            Dim source = PresentationSource.FromDependencyObject(sender)
            If source IsNot Nothing Then
                Dim dpi = source.CompositionTarget.TransformToDevice
                ' For a pure scale transform the determinant is M11 × M22, so 100% scaling gives 1
                ' and no zoom is set. At 150% scaling, M11 is 1.5 and the zoom becomes 1.5 × 100 +
                ' 30 = 180.
                If dpi.Determinant > 1 Then
                    Dim currentZoomLevel As Integer = CInt(dpi.M11 * 100 + 30)
                    ' Any failure here, such as a missing field or a failed cast, is caught below
                    ' and logged instead of being thrown.
                    Dim wb As SHDocVw.InternetExplorer = DirectCast(GetType(WebBrowser).GetField("_axIWebBrowser2", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(sender), SHDocVw.InternetExplorer)
                    wb.ExecWB(SHDocVw.OLECMDID.OLECMDID_OPTICAL_ZOOM, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DONTPROMPTUSER, currentZoomLevel, IntPtr.Zero)
                End If
            End If
        Catch ex As Exception
            Logger.Write(ex.Message, LogMsgType.[Error], False)
        End Try
    End Sub

    Private Sub Webbrowser_Navigating(ByVal sender As Object, ByVal e As Navigation.NavigatingCancelEventArgs)
        ' Every navigation target, including redirects, is offered to the token callback, and
        ' navigation is never cancelled.
        GetAuthtoken(e.Uri)
    End Sub

    Public Sub GetAuthtoken(ByVal uri As Uri)
        Try
            ' The progress ring is shown on every navigation. When OnAuthCallback returns Nothing,
            ' only LoadComplete's switch back to Login follows.
            ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ProgressRing
            Dim authToken As OrchestratorAuthToken = OrchestratorAPIClient.OnAuthCallback(uri)
            If authToken IsNot Nothing Then
                ' The profile update, the session update and LoginSuccess all run inside one
                ' Dispatcher.Dispatch call.
                SOLDEREX.RPA.LIB.SCHEMAS.Dispatcher.Dispatch(Sub()
                                                            DirectCast(lstProfiles.SelectedItem, OrchestratorProfile).AuthToken = authToken
                                                            Dim sessionToken As New OrchAuthToken With {.access_token = authToken.AccessToken, .expires_in = authToken.ExpiresIn, .error = authToken.Error, .error_description = authToken.ErrorDescription, .IssuedUtc = authToken.IssuedTimeUtc, .refresh_token = authToken.RefreshToken, .token_type = authToken.TokenType}
                                                            Dim projectType As Orchestrator.ProjectTypes = Nothing
                                                            ' If _projectType does not parse, projectType keeps
                                                            ' its Nothing default, which is the enum's zero
                                                            ' value.
                                                            [Enum].TryParse(Of Orchestrator.ProjectTypes)(ProjectTypeInfo._projectType, projectType)
                                                            Orchestrator.Current.AuthToken = sessionToken
                                                            Orchestrator.Current.URL = lstProfiles.SelectedItem.Url
                                                            Orchestrator.Current.ProcessType = projectType
                                                            RaiseEvent OnStateChanged(AuthControlState.LoginSuccess)
                                                        End Sub)
                ' Set right after the work is queued, not after the dispatched block has run.
                isConnected = True
            End If
        Catch ex As Exception
            ' Errors are rendered into the embedded browser only when the profile does not use an
            ' external browser; otherwise nothing is shown.
            If Not lstProfiles.SelectedItem.UseExternalBrowser Then
                SOLDEREX.RPA.LIB.SCHEMAS.Dispatcher.Dispatch(Sub()
                                                            authBrowser.NavigateToString(String.Format("<html><body style='color:orangered;'><div style='font-weight:500;'>{0}</div><div>{1}</div></body></html>", "Authentication Error", ex.Message))
                                                        End Sub)
            End If
        End Try
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As RoutedEventArgs)
        ' The browser is disposed before the host is told to go back to profile selection.
        ClearBrowser()
        RaiseEvent OnStateChanged(AuthControlState.ChangeProfile)
    End Sub

    Private Sub BtnReload_Click(sender As Object, e As RoutedEventArgs)
        ' Reload repeats the whole login sequence, including a new browser and a new session.
        LoginAsync()
    End Sub

    Private Sub CheckBox_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    Private Sub cmbDomain_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim combo As ComboBox = TryCast(sender, ComboBox)
        If combo.IsLoaded Then
            Dim context As Object = sender.DataContext
            If context IsNot Nothing Then
                Dim selectedDomain As Object = context.SelectedDomainProfile
            End If
        End If
    End Sub

    Private Sub TextBox_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ValidateSelectedProfile()
    End Sub

    Private Sub cmbDomain_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim combo As ComboBox = TryCast(sender, ComboBox)
        If combo.IsLoaded Then
            Dim context As Object = sender.DataContext
            Dim selectedDomain As String = cmbDomain.Text.ToString()
            ' The check runs when a domain is selected or text was typed. Typed text must match a
            ' domain name of the selected profile exactly, and case matters; otherwise both the
            ' selection and the text are cleared.
            If context.SelectedDomainProfile IsNot Nothing OrElse Not String.IsNullOrEmpty(selectedDomain) Then
                If Not GlobalConfiguration.Current.SelectedOrchestratorProfile.Domains.Any(Function(p) p.Name.Equals(selectedDomain)) Then
                    MessageBox.Show("Please select correct domain.", "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                    cmbDomain.SelectedItem = Nothing
                    cmbDomain.Text = String.Empty
                End If
            End If
        End If
    End Sub

    Private Sub ValidateSelectedProfile()
        If lstProfiles.SelectedItem IsNot Nothing Then
            Dim currentProfile As OrchestratorProfile = DirectCast(lstProfiles.SelectedItem, OrchestratorProfile)
            If currentProfile IsNot Nothing Then
                If currentProfile.SelectedDomainProfile IsNot Nothing Then
                    ' Flags another profile, with a different ID, that has the same Url string and
                    ' the same selected domain ID. For example, two profiles with one URL but
                    ' domains A and B pass, while a second profile with domain A is rejected and
                    ' its domain is cleared.
                    If GlobalConfiguration.Current.OrchestratorProfiles.Any(Function(p) Not p.ID = currentProfile.ID AndAlso p.Url = currentProfile.Url AndAlso p.SelectedDomainProfile IsNot Nothing AndAlso p.SelectedDomainProfile.ID = currentProfile.SelectedDomainProfile.ID) Then
                        MessageBox.Show("Instance URL and Domain combination already exists.", "Information", MessageBoxButton.OK, MessageBoxImage.Information)
                        Me.cmbDomain.SelectedItem = Nothing
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub lstProfiles_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Forwards the raw selected item, which may be Nothing, to the host.
        RaiseEvent OnSelectionChange(lstProfiles.SelectedItem)
    End Sub

    Private Sub TabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The hub tab maps to ListProfiles and the proxy tab to ProxySettings; any other tab
        ' leaves the state unchanged.
        If tabRPAHub.IsSelected Then
            ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ListProfiles
        ElseIf tabProxySettings.IsSelected Then
            ConnectionManagerViewModel.Current.ConnectionManagerState = ConnectionManagerStates.ProxySettings
        End If
    End Sub

End Class
