' Backs a connection-manager screen for adding, editing and removing the orchestrator profiles
' held in GlobalConfiguration.Current. The shared constructor builds one shared instance, exposed
' through Current. Handles clauses wire the add, edit and remove commands to private handlers. Add
' and edit put a new profile object in AddOrEditOrchestratorProfile and switch
' ConnectionManagerState, and both raise change notifications for the view. Removal updates the
' stored list, saves it, selects the first remaining profile and raises a disconnect event, and it
' clears session tokens through ClearAuthTokens when the removed profile had one.
Imports System.Windows
Imports SOLDEREX.RPA.LIB.SCHEMAS

Public Class ConnectionManagerViewModel
    Inherits INPCBase

    Private Shared WithEvents _this As ConnectionManagerViewModel

    ''' <summary>
    ''' Runs once, before the type is first used, so Current returns the same instance every time.
    ''' </summary>
    Shared Sub New()
        _this = New ConnectionManagerViewModel()
    End Sub

    Sub New()
        ' With at least one saved profile the screen opens on the list; otherwise the state keeps
        ' its default enum value.
        If GlobalConfiguration.Current.OrchestratorProfiles IsNot Nothing AndAlso GlobalConfiguration.Current.OrchestratorProfiles.Count > 0 Then
            ConnectionManagerState = ConnectionManagerStates.ListProfiles
        End If

    End Sub

    Public Shared ReadOnly Property Current As ConnectionManagerViewModel
        Get
            Return _this
        End Get
    End Property

    Public ReadOnly Property Configuration As GlobalConfiguration
        Get
            Return GlobalConfiguration.Current
        End Get
    End Property

    Private WithEvents pAddprofileCmd As New Command
    Public ReadOnly Property AddProfileCmd As Command
        Get
            Return pAddprofileCmd
        End Get
    End Property
    Private WithEvents pEditprofileCmd As New Command
    Public ReadOnly Property EditProfileCmd As Command
        Get
            Return pEditprofileCmd
        End Get
    End Property
    Private WithEvents pRemoveProfileCmd As New Command
    Public ReadOnly Property RemoveProfileCmd As Command
        Get
            Return pRemoveProfileCmd
        End Get
    End Property
    Private _connectionManagerState As ConnectionManagerStates
    Public Property ConnectionManagerState As ConnectionManagerStates
        Get
            Return _connectionManagerState
        End Get
        Set(value As ConnectionManagerStates)
            _connectionManagerState = value
            NotifyChanged("ConnectionManagerState")
        End Set
    End Property
    Private pAddOrEditOrchestratorProfile As OrchestratorProfile
    Public Property AddOrEditOrchestratorProfile As OrchestratorProfile
        Get
            Return pAddOrEditOrchestratorProfile
        End Get
        Set(value As OrchestratorProfile)
            pAddOrEditOrchestratorProfile = value
            NotifyChanged("AddOrEditOrchestratorProfile")
        End Set
    End Property
    Public Property State As ConnectionManagerStates
    Public Shared ReadOnly Property CurrentConnectionManagerState As ConnectionManagerStates
        Get
            If Current IsNot Nothing Then Return Current.ConnectionManagerState
            Return String.Empty
        End Get
    End Property

    Public Shared ReadOnly Property HasAnyAuthenticatedProfile As Boolean
        Get
            ' True when the shared instance exists and at least one stored profile has a non-null
            ' AuthToken; an empty list gives False.
            Return Current IsNot Nothing AndAlso Current.Configuration.OrchestratorProfiles.Count > 0 AndAlso GlobalConfiguration.Current.OrchestratorProfiles.Any(Function(p) p.AuthToken IsNot Nothing)
        End Get
    End Property

    Private Sub OnAddProfile(param As Object) Handles pAddprofileCmd.OnCommand
        ' The new profile gets a fresh GUID string as its ID, a blank name and URL, and is marked
        ' selected; it is only held here, not added to the stored list.
        AddOrEditOrchestratorProfile = New OrchestratorProfile() With
            {
                .ID = Guid.NewGuid().ToString(),
                .Name = "",
                .Url = "",
                .IsSelected = True
            }
        ConnectionManagerState = ConnectionManagerStates.AddProfile
    End Sub

    Private Sub OnRemoveProfile(param As Object) Handles pRemoveProfileCmd.OnCommand
        If param IsNot Nothing Then
            ' param is typed Object, so param.ID is resolved at run time, and the stored profile
            ' is matched on that ID.
            Dim profile As OrchestratorProfile = GlobalConfiguration.Current.OrchestratorProfiles.Where(Function(p) p.ID = param.ID).FirstOrDefault()
            ' Only a profile with a token asks for confirmation; answering No returns at once,
            ' with nothing removed and no disconnect raised.
            If profile IsNot Nothing AndAlso profile.AuthToken IsNot Nothing Then
                Dim answer As MessageBoxResult =
                Windows.MessageBox.Show("Would you like to remove instance and also logout automatically?",
                              "Confirmation", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If answer = MessageBoxResult.Yes Then
                    GlobalConfiguration.Current.OrchestratorProfiles.Remove(profile)
                    GlobalConfiguration.Current.Save()
                    ClearAuthTokens(profile)
                    ' The first remaining profile becomes selected, or Nothing when the list is
                    ' now empty.
                    GlobalConfiguration.Current.SelectedOrchestratorProfile = GlobalConfiguration.Current.OrchestratorProfiles.FirstOrDefault()
                Else
                    Exit Sub
                End If
            Else
                GlobalConfiguration.Current.OrchestratorProfiles.Remove(profile)
                GlobalConfiguration.Current.Save()
                GlobalConfiguration.Current.SelectedOrchestratorProfile = GlobalConfiguration.Current.OrchestratorProfiles.FirstOrDefault()
            End If
            ' Reached on both removal paths, but not after a No answer.
            GlobalConfiguration.Current.RaiseOnDisconnect()
        End If
    End Sub
    ''' <summary>
    ''' Wipes the profile's token and domains, then resets the session fields on
    ''' Orchestrator.Current: token, URL, process type, domain ID and impersonation.
    ''' </summary>
    Public Shared Sub ClearAuthTokens(profile As OrchestratorProfile)
        profile.AuthToken = Nothing
        profile.Domains = Nothing

        Global.SOLDEREX.RPA.LIB.SCHEMAS.Orchestrator.Current.AuthToken = Nothing
        Global.SOLDEREX.RPA.LIB.SCHEMAS.Orchestrator.Current.URL = Nothing
        Global.SOLDEREX.RPA.LIB.SCHEMAS.Orchestrator.Current.ProcessType = Nothing
        Global.SOLDEREX.RPA.LIB.SCHEMAS.Orchestrator.Current.DomainID = Nothing
        Global.SOLDEREX.RPA.LIB.SCHEMAS.Orchestrator.Current.IsImpersonationEnabled = False
    End Sub
    Private Sub OnEditProfile(param As Object) Handles pEditprofileCmd.OnCommand
        ' Editing works on a copy with the ID, name, URL, default flag and browser choice, so the
        ' form's changes do not touch the stored profile here.
        AddOrEditOrchestratorProfile = New OrchestratorProfile() With
            {
                .ID = param.ID,
                .Name = param.Name,
                .Url = param.Url,
                .IsDefaultProfile = param.IsDefaultProfile,
                .UseExternalBrowser = param.UseExternalBrowser
            }
        ConnectionManagerState = ConnectionManagerStates.EditProfile
    End Sub
End Class
