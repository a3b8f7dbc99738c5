' Holds the per-user orchestrator profile list and proxy settings in one shared instance, which is
' read from and written to a JSON file in the local application data folder. Current loads that
' file on first access and falls back to an empty instance; the shared Current* helpers and
' CheckCurrentAuthenticatedProfile all read through it. SelectedOrchestratorProfile and AuthToken
' are left out of the JSON, so the selection is saved only through each profile's IsSelected flag.
' After deserializing, Load rebuilds the selection and each profile's domain reference.
' ProjectTypeInfo keeps one shared project-type string.
Imports System.IO
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports SOLDEREX.RPA.LIB.Schemas.Common
Imports SOLDEREX.RPA.LIB.Schemas.Tenant
Imports SOLDEREX.RPA.LIB.Schemas.Host
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class GlobalConfiguration
    Inherits INPCBase

    ''' <summary>
    ''' Both paths are computed once, when the class is first used. Save creates the folder if it
    ''' does not exist.
    ''' </summary>
    <JsonIgnore, XmlIgnore()> Private Shared IBAppDataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DorviLioRPA")
    <JsonIgnore, XmlIgnore()> Private Shared ConfigFilePath As String = Path.Combine(IBAppDataFolder, "global.config")
    ''' <summary>
    ''' Once set, this cached instance is kept, so Current does not re-read the file.
    ''' </summary>
    Private Shared _this As GlobalConfiguration = Nothing
    <JsonIgnore, XmlIgnore()> Public Shared ReadOnly Property Current As GlobalConfiguration
        Get
            If _this Is Nothing Then
                _this = Load()
            End If
            ' Load returns Nothing when the file is missing or unreadable or the JSON is bad. In
            ' that case Current returns a fresh instance with no profiles and an empty proxy, so
            ' it never yields Nothing.
            If (_this Is Nothing) Then
                _this = New GlobalConfiguration()
            End If
            Return _this
        End Get
    End Property

    Public Shared ReadOnly Property CurrentOrchestratorUrl As String
        Get
            ' Returns an empty string, not Nothing, when no profile is selected.
            If Current Is Nothing OrElse Current.SelectedOrchestratorProfile Is Nothing Then
                Return String.Empty
            End If
            Return Current.SelectedOrchestratorProfile.Url
        End Get
    End Property
    Public Shared ReadOnly Property CurrentOrchestratorUser As String
        Get
            If Current Is Nothing OrElse Current.SelectedOrchestratorProfile Is Nothing Then
                Return String.Empty
            End If
            Return Current.SelectedOrchestratorProfile.Username
        End Get
    End Property
    Public Shared ReadOnly Property CurrentHostUrl As String
        Get
            ' A default profile wins over the selected one. With A marked default and B selected,
            ' A's Url is returned. The first IsSelected profile is used only when no profile is
            ' marked default.
            Dim defaultProfile As OrchestratorProfile = Current.OrchestratorProfiles.Where(Function(s) s.IsDefaultProfile).FirstOrDefault()
            If defaultProfile IsNot Nothing Then
                Return defaultProfile.Url
            End If
            Dim selectedProfile As OrchestratorProfile = Current.OrchestratorProfiles.Where(Function(p) p.IsSelected).FirstOrDefault()
            If selectedProfile IsNot Nothing Then
                Return selectedProfile.Url
            End If
            Return String.Empty
        End Get
    End Property
    Public Shared ReadOnly Property HasDefaultProfile As Boolean
        Get
            Return Current.OrchestratorProfiles.Any(Function(s) s.IsDefaultProfile)
        End Get
    End Property
    Public Shared Function CheckCurrentAuthenticatedProfile() As Boolean
        ' True only when a selected profile holds an AuthToken. AuthToken is not saved, so a
        ' freshly loaded configuration returns False until a token is assigned.
        If Current.OrchestratorProfiles.Count > 0 AndAlso Current.SelectedOrchestratorProfile IsNot Nothing Then
            Return (Current.SelectedOrchestratorProfile.AuthToken IsNot Nothing)
        End If
        Return False
    End Function

    Public Event OnProfileDisconnect()

    Private Shared Function Load() As GlobalConfiguration
        Try

            ' ReadAllText throws when the file is missing, and the Catch below handles it.
            Dim configuration As GlobalConfiguration = JsonConvert.DeserializeObject(My.Computer.FileSystem.ReadAllText(ConfigFilePath), GetType(GlobalConfiguration))
            If configuration.OrchestratorProfiles IsNot Nothing Then
                Dim selectedProfile As Object = Nothing
                ' The getter scans the deserialized IsSelected flags, so this finds the first
                ' flagged profile and then the first profile with the same ID. When no profile is
                ' flagged, the first profile in the list is used.
                If configuration.SelectedOrchestratorProfile IsNot Nothing Then
                    selectedProfile = configuration.OrchestratorProfiles.FirstOrDefault(Function(p) p.ID = configuration.SelectedOrchestratorProfile.ID)
                Else
                    selectedProfile = configuration.OrchestratorProfiles.FirstOrDefault()
                End If
                If selectedProfile IsNot Nothing Then

                    ' The setter clears IsSelected on every profile and then sets it on this one,
                    ' so at most one profile stays flagged.
                    configuration.SelectedOrchestratorProfile = selectedProfile
                    ' All is used as a loop: the lambda always returns True, so every profile is
                    ' visited. Deserialization creates SelectedDomainProfile as its own object, so
                    ' it is replaced with the entry in Domains that has the same ID, making both
                    ' refer to one instance. It becomes Nothing when no domain matches.
                    configuration.OrchestratorProfiles.All(Function(p)
                                                     If p.SelectedDomainProfile IsNot Nothing AndAlso p.Domains IsNot Nothing Then
                                                         p.SelectedDomainProfile = p.Domains.FirstOrDefault(Function(d) d.ID = p.SelectedDomainProfile.ID)
                                                     End If
                                                     Return True
                                                 End Function)
                End If
            End If
            Return configuration
        Catch ex As Exception
        End Try
        ' Any exception ends here, including a missing file, invalid JSON, or JSON "null" (whose
        ' OrchestratorProfiles access throws).
        Return Nothing
    End Function


    Public Sub Save()
        If Not My.Computer.FileSystem.DirectoryExists(IBAppDataFolder) Then
            My.Computer.FileSystem.CreateDirectory(IBAppDataFolder)
        End If
        ' Overwrites the whole file because append is False. Members marked JsonIgnore are
        ' omitted, and the proxy password is written only in its protected form.
        My.Computer.FileSystem.WriteAllText(ConfigFilePath, JsonConvert.SerializeObject(Me), False)
    End Sub
    Public Sub RaiseOnDisconnect()
        ' Handlers attach per instance, so only subscribers of this object, for example Current,
        ' are notified.
        RaiseEvent OnProfileDisconnect()
    End Sub

    Public Sub New()
        ' A new instance always has a Proxy. During deserialization, a Proxy value in the JSON
        ' replaces it.
        Me.Proxy = New ProxyCredentials()
    End Sub

    Private _OrchestratorProfiles As ObservableCollection(Of OrchestratorProfile) = New ObservableCollection(Of OrchestratorProfile)
    Public Property OrchestratorProfiles As ObservableCollection(Of OrchestratorProfile)
        Get
            Return _OrchestratorProfiles
        End Get
        Set(value As ObservableCollection(Of OrchestratorProfile))
            _OrchestratorProfiles = value
            NotifyChanged("OrchestratorProfiles")
        End Set
    End Property
    Private _Proxy As ProxyCredentials
    Public Property Proxy As ProxyCredentials
        Get
            Return _Proxy
        End Get
        Set(value As ProxyCredentials)
            _Proxy = value
        End Set
    End Property

    Private pSelectedOrchestratorProfile As OrchestratorProfile

    <XmlIgnore(), JsonIgnore()>
    Public Property SelectedOrchestratorProfile As OrchestratorProfile
        Get
            ' The backing field is cleared on every read, so the result depends only on the
            ' IsSelected flags: the first flagged profile, or Nothing.
            pSelectedOrchestratorProfile = Nothing
            If pSelectedOrchestratorProfile Is Nothing Then
                For Each profile As OrchestratorProfile In OrchestratorProfiles
                    If profile.IsSelected Then
                        pSelectedOrchestratorProfile = profile
                        Exit For
                    End If
                Next
            End If
            Return pSelectedOrchestratorProfile
        End Get
        Set(value As OrchestratorProfile)
            ' Assigning Nothing clears every flag, leaving no selection.
            pSelectedOrchestratorProfile = value
            For Each profile As OrchestratorProfile In OrchestratorProfiles
                profile.IsSelected = False
            Next
            If pSelectedOrchestratorProfile IsNot Nothing Then
                pSelectedOrchestratorProfile.IsSelected = True
            End If
            NotifyChanged("SelectedOrchestratorProfile")
        End Set
    End Property

End Class
Public Class OrchestratorProfile
    Inherits INPCBase

    Private pID As String
    Public Property ID As String
        Get
            Return pID
        End Get
        Set(value As String)
            pID = value
            NotifyChanged("ID")
        End Set
    End Property
    Private pName As String
    Public Property Name As String
        Get
            Return pName
        End Get
        Set(value As String)
            pName = value
            NotifyChanged("Name")
        End Set
    End Property
    Private pUrl As String
    Public Property Url As String
        Get
            Return pUrl
        End Get
        Set(value As String)
            pUrl = value
            ' Non-empty values are trimmed, so " abc " becomes "abc". Nothing and empty strings
            ' are stored unchanged.
            If Not String.IsNullOrEmpty(pUrl) Then pUrl = pUrl.Trim()
            NotifyChanged("Url")
        End Set
    End Property
    Private pUsername As String
    Public Property Username As String
        Get
            Return pUsername
        End Get
        Set(value As String)
            pUsername = value
            NotifyChanged("Username")
        End Set
    End Property

    Private pIsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return pIsSelected
        End Get
        Set(value As Boolean)
            pIsSelected = value
            NotifyChanged("IsSelected")
        End Set
    End Property
    Private pAuthToken As OrchestratorAuthToken

    <XmlIgnore, JsonIgnore>
    Public Property AuthToken As OrchestratorAuthToken
        Get
            Return pAuthToken
        End Get
        Set(value As OrchestratorAuthToken)
            pAuthToken = value
            NotifyChanged("AuthToken")
        End Set
    End Property

    Private _Domains As ObservableCollection(Of DomainModel) = New ObservableCollection(Of DomainModel)
    Public Property Domains As ObservableCollection(Of DomainModel)
        Get
            Return _Domains
        End Get
        Set(value As ObservableCollection(Of DomainModel))
            _Domains = value
            NotifyChanged("Domains")
        End Set
    End Property
    Private pSelectedDomainProfile As DomainModel
    Public Property SelectedDomainProfile As DomainModel
        Get
            Return pSelectedDomainProfile
        End Get
        Set(value As DomainModel)
            pSelectedDomainProfile = value
            NotifyChanged("SelectedDomainProfile")
        End Set
    End Property
    Private pIsDefaultProfile As Boolean

    ''' <summary>
    ''' The property is declared Object but stored in a Boolean field, so an assigned value is
    ''' converted to Boolean and reads return a boxed Boolean. The Where and Any filters above rely
    ''' on that.
    ''' </summary>
    Public Property IsDefaultProfile As Object
        Get
            Return pIsDefaultProfile
        End Get
        Set(value As Object)
            pIsDefaultProfile = value
            NotifyChanged("IsDefaultProfile")
        End Set
    End Property
    Private pUseExternalBrowser As Boolean
    Public Property UseExternalBrowser As Boolean
        Get
            Return pUseExternalBrowser
        End Get
        Set(value As Boolean)
            pUseExternalBrowser = value
            NotifyChanged("UseExternalBrowser")
        End Set
    End Property
    Public Function IsValid() As Boolean

        Dim parsedUri As Uri = Nothing
        ' True only when the URL is non-empty, the token has a non-empty AccessToken, and the URL
        ' parses as absolute with an http or https scheme. A relative path or any other scheme
        ' fails.
        Return Not String.IsNullOrEmpty(pUrl) AndAlso pAuthToken IsNot Nothing AndAlso Not String.IsNullOrEmpty(pAuthToken.AccessToken) AndAlso Uri.TryCreate(pUrl, UriKind.Absolute, parsedUri) AndAlso (parsedUri.Scheme = Uri.UriSchemeHttp Or parsedUri.Scheme = Uri.UriSchemeHttps)
    End Function

    Private pCertificatePathOrName As String
    Public Property CertificatePathOrName As String
        Get
            Return pCertificatePathOrName
        End Get
        Set(value As String)
            pCertificatePathOrName = value
            NotifyChanged("CertificatePathOrName")
        End Set
    End Property

    Private pCertificateThumbprint As String
    Public Property CertificateThumbprint As String
        Get
            Return pCertificateThumbprint
        End Get
        Set(value As String)
            pCertificateThumbprint = value
            NotifyChanged("CertificateThumbprint")
        End Set
    End Property
End Class

Public Class ProjectTypeInfo
    ''' <summary>
    ''' The field is Shared, so calling SetProjectType on any instance changes the value every
    ''' instance sees.
    ''' </summary>
    Public Shared _projectType As String = String.Empty

    Public Sub SetProjectType(ByVal projectType As String)
        _projectType = projectType
    End Sub

End Class
