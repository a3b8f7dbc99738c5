' Describes a framework host endpoint and its plugin configuration, which is fetched from a remote
' REST service, saved locally as JSON and used to install mandatory plugins. GetRemoteConfig
' downloads and unwraps the configuration, deserializes it into a FrameworkHost, sets EndPoint and
' writes the file located by GetConfigPath. Both that config path and RuntimePath sit under the
' shared Path folder, in a subfolder named after EndPoint's host, so EndPoint must hold an
' absolute URL before either is read. Sync then ensures the runtime folder exists, stops helper
' processes and syncs each mandatory plugin in InstallOrder. While a plugin syncs, its events are
' relayed through the host's own OnDownload, OnInstalltion and OnMessage events.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.ComponentModel
Imports System.Text
Imports System.Windows.Forms
Imports SOLDEREX.COMMON.LOG
Imports System.Collections.ObjectModel

Public Class FrameworkHost
    Inherits INPCBase

    ''' <summary>
    ''' Root folder for every host, each of which gets a subfolder named after its endpoint's host
    ''' name; being Shared and settable, changing it moves the config and runtime paths of all
    ''' hosts.
    ''' </summary>
    Public Shared Property Path() As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ServiceNowRPA"
    Public Shared ReadOnly Property ConfigFileName() As String = "PluginsConfig.json"
    <JsonIgnore>
    Public Shared ReadOnly Property LocalRepositoryPath() As String = My.Computer.FileSystem.CombinePath(Path, ".repository")
    ''' <summary>
    ''' Relative REST path appended to the trimmed endpoint URL when GetRemoteConfig downloads the
    ''' plugin configuration.
    ''' </summary>
    Private Shared ReadOnly Property PluginsConfigRestEndpoint = "/api/sn_rpa_fdn/getpluginsconfig"

    ''' <summary>
    ''' Starts empty, and RuntimePath and GetConfigPath throw until an absolute URL is assigned.
    ''' </summary>
    Private pEndPoint As String = ""
    ''' <summary>
    ''' The ReadOnly attribute only limits editing in designers and property grids; code can still
    ''' set the value, as GetRemoteConfig does.
    ''' </summary>
    <[ReadOnly](True)>
    Public Property EndPoint() As String
        Get
            Return pEndPoint
        End Get
        Set(value As String)
            pEndPoint = value
            NotifyChanged("EndPoint")
        End Set
    End Property

    Private pVersion As String = "4.0"
    ''' <summary>
    ''' this attribute is current MAJOR.MINOR version number determines the plugin configuration schema
    '''  it does not actually represent the framework core version
    '''  the actual framework core version is described by major.minor.build.revision from the RPA certificate
    '''  in case we have a trustworthy host because we check the certificate before we get this class
    ''' </summary>
    <JsonIgnore, [ReadOnly](True)>
    Public Property Version() As String
        Get
            ' Always returns 4.0, because the setter discards whatever value it is given.
            Return pVersion
        End Get
        <Obsolete("Only used for xml serialization", True)>
        Set(value As String)
        End Set
    End Property
    Private pRepositoryUrl As String
    ''' <summary>
    ''' it is used when a user is connected via VPN to a local repository address
    ''' </summary>
    <[ReadOnly](True)>
    Public Property RepositoryUrl() As String
        Get
            Return pRepositoryUrl
        End Get
        Set(value As String)
            pRepositoryUrl = value
            NotifyChanged("RepositoryUrl")
        End Set
    End Property

    Private pStudioPluginID As String = String.Empty
    <[ReadOnly](True)>
    Public Property StudioPluginID() As String
        Get
            Return pStudioPluginID
        End Get
        Set(value As String)
            pStudioPluginID = value
            NotifyChanged("StudioPluginID")
        End Set
    End Property
    Private pRobotPluginID As String = String.Empty
    <[ReadOnly](True)>
    Public Property RobotPluginID() As String
        Get
            Return pRobotPluginID
        End Get
        Set(value As String)
            pRobotPluginID = value
            NotifyChanged("RobotPluginID")
        End Set
    End Property
    Private pRDAPluginID As String = String.Empty
    <[ReadOnly](True)>
    Public Property RDAPluginID() As String
        Get
            Return pRDAPluginID
        End Get
        Set(value As String)
            pRDAPluginID = value
            NotifyChanged("RDAPluginID")
        End Set
    End Property
    <JsonIgnore>
    Public ReadOnly Property RuntimePath() As String
        Get
            ' For an endpoint whose host is h, this gives Path\h\Runtime; it throws through
            ' GetHostFromUrl when EndPoint is not an absolute URL.
            Return IO.Path.Combine(FrameworkHost.Path, GetHostFromUrl(EndPoint), "Runtime")
        End Get
    End Property


    Private pRPAPluginVersion As String
    <[ReadOnly](True)>
    Public Property RPAPluginVersion() As String
        Get
            Return pRPAPluginVersion
        End Get
        Set(value As String)
            pRPAPluginVersion = value
            NotifyChanged("RPAPluginVersion")
        End Set
    End Property

#Region "Instance"

    Public Shared Function GetConfigPath(endPoint As String) As String
        ' Uses the same host-based folder as RuntimePath, so a host's PluginsConfig.json sits
        ' beside its Runtime folder.
        Return IO.Path.Combine(Path, GetHostFromUrl(endPoint), ConfigFileName)
    End Function
    Private Shared Function GetHostFromUrl(url As String) As String
        Dim uriAddress As Uri = Nothing
        ' Only the host component is kept, so scheme, port and path are dropped, and two endpoints
        ' on the same host share one folder.
        If Uri.TryCreate(url, UriKind.Absolute, uriAddress) Then
            Return uriAddress.Host
        End If
        Throw New Exception("Invalid endpoint")
    End Function

    ''' <summary>
    ''' Held as an Integer but exposed as a String, so each access converts, and assigned text must
    ''' be numeric or the setter throws.
    ''' </summary>
    Private pUSN As Integer = 0
    <[ReadOnly](True)>
    Public Property USN() As String
        Get
            Return pUSN
        End Get
        Set(value As String)
            pUSN = value
            NotifyChanged("USN")
        End Set
    End Property

    ''' <summary>
    ''' Initialized empty so FindPluginById and Sync work on a host that lists no plugins.
    ''' </summary>
    Public Property Plugins() As ObservableCollection(Of FrameworkPlugin) = New ObservableCollection(Of FrameworkPlugin)

    Public Property Dependencies As ObservableCollection(Of FrameworkPatch) = New ObservableCollection(Of FrameworkPatch)

    ''' <summary>
    ''' Returns False for an unknown ID; otherwise the plugin checks itself against this host's
    ''' RuntimePath for the given version.
    ''' </summary>
    Public Function IsPluginInstalled(PluginId As String, pluginVersion As FrameworkPluginVersion) As Boolean
        Dim plugin = FindPluginById(PluginId)
        If plugin IsNot Nothing Then
            Return plugin.IsInstalled(RuntimePath, pluginVersion)
        End If
        Return False
    End Function
    Public Function FindPluginById(PluginId As String) As FrameworkPlugin
        If Me.Plugins IsNot Nothing Then
            ' The comparison is case-sensitive, and if IDs repeat, the first matching plugin is
            ' returned.
            Return Me.Plugins.Where(Function(p) p.ID.Equals(PluginId)).FirstOrDefault
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True once every mandatory plugin has synced. On the first failure it either rethrows
    ''' (throwOnError) or logs and returns False, and later plugins stay unsynced. Plugins that are
    ''' not mandatory are never synced here.
    ''' </summary>
    Public Function Sync(Optional throwOnError = False) As Boolean
        If Not My.Computer.FileSystem.DirectoryExists(Me.RuntimePath) Then
            My.Computer.FileSystem.CreateDirectory(Me.RuntimePath)
        End If
        PreReqToSync()
        ' OrderBy is stable, so plugins that share an InstallOrder keep their list order.
        Dim mandatoryPlugins As List(Of FrameworkPlugin) = Me.Plugins.Where(Function(p) p.Mandatory).OrderBy(Function(p) p.InstallOrder).ToList
        For Each p As FrameworkPlugin In mandatoryPlugins
            Try
                ' Handlers are attached only for the duration of this plugin's sync, so its
                ' progress reaches listeners of the host.
                AddHandler p.OnDownload, AddressOf On_Download
                AddHandler p.OnInstalltion, AddressOf On_Installtion
                AddHandler p.OnMessage, AddressOf On_Message

                ' A False result becomes an exception carrying the plugin's own StatusMessage, so
                ' both kinds of failure share the handling below.
                If Not p.Sync(Me, Me.RuntimePath, p.LatestPluginVersion) Then Throw New Exception(p.StatusMessage)
            Catch ex As Exception
                p.Status = "Failed"
                p.StatusMessage = "Failed to sync plugin ('" & p.Name & "'). " & ex.Message
                If p.Mandatory Then
                    If throwOnError Then
                        ' Only the message is carried over; the original exception type and stack
                        ' trace are not kept.
                        Throw New Exception(ex.Message)
                    Else
                        Logger.Write(p.StatusMessage, LogMsgType.Error, False)
                        Return False
                    End If
                End If
            Finally
                ' Finally also runs on the early Return and on a rethrow, so no plugin keeps a
                ' handler pointing back to this host.
                RemoveHandler p.OnDownload, AddressOf On_Download
                RemoveHandler p.OnInstalltion, AddressOf On_Installtion
                RemoveHandler p.OnMessage, AddressOf On_Message
            End Try
        Next
        Return True
    End Function

    Public Event OnMessage(ByVal msg As String)
    Protected Friend Sub On_Message(ByVal msg As String)
        RaiseEvent OnMessage(msg)
    End Sub
    ''' <summary>
    ''' Kills every running instance of the listed helper processes before the plugins sync; any
    ''' error, such as denied access, is swallowed so the sync still goes ahead.
    ''' </summary>
    Private Sub PreReqToSync()
        Try
            Dim processNames As String() = New String() {"SOLDEREX.RPA.ChromeNativeMessaging", "SOLDEREX.RPA.EdgeNativeMessaging"}
            For Each processName As String In processNames
                Dim running = Process.GetProcessesByName(processName)
                For Each runningProcess In running
                    runningProcess.Kill()
                Next
            Next
        Catch ex As Exception

        End Try

    End Sub
    Public Event OnDownload(ByVal Message As String, ByVal percent As Integer)
    Protected Friend Sub On_Download(ByVal Message As String, ByVal percent As Integer)
        RaiseEvent OnDownload(Message, percent)
    End Sub
    Public Event OnInstalltion(ByVal Message As String)
    Protected Friend Sub On_Installtion(ByVal Message As String)
        RaiseEvent OnInstalltion(Message)
    End Sub

#End Region

#Region "Shared"

    ''' <summary>
    ''' Logs any failure and returns Nothing, optionally showing a message box first, so callers
    ''' must check for Nothing.
    ''' </summary>
    Public Shared Function GetRemoteConfig(ByVal endpoint As String, Optional notifyUserOnError As Boolean = False) As FrameworkHost
        Try
            Using client As New WebClient()
                client.Headers.Add(HttpRequestHeader.Accept, "application/json")
                client.UseDefaultCredentials = True
                ' Trimmed before use so the stored EndPoint and the folder names derived from it
                ' carry no stray spaces.
                endpoint = endpoint.Trim
                Dim responseContent = client.DownloadString(endpoint & PluginsConfigRestEndpoint)

                If String.IsNullOrEmpty(responseContent) Then
                    Throw New Exception("Response was empty.")
                End If

                Dim responseJson = JsonConvert.DeserializeObject(Of JObject)(responseContent)
                If responseJson Is Nothing Then
                    Throw New Exception("Response content has invalid json.")
                End If

                ' A top-level error object that has a message aborts with that message; one
                ' without a message falls through to the result check.
                Dim errors = responseJson.SelectToken("error")
                If errors IsNot Nothing Then
                    Dim message = errors.SelectToken("message")
                    If message IsNot Nothing Then
                        Throw New Exception(CType(message, String))
                    End If
                End If

                Dim resultContentToken = responseJson.SelectToken("result")
                If resultContentToken Is Nothing Then
                    Throw New Exception("Result key was not found.")
                End If

                ' The result value is text that must decode into a second JSON document holding
                ' errors and data.
                Dim pluginsJson = Serializers.Base64ToString(resultContentToken)
                If String.IsNullOrEmpty(pluginsJson) Then
                    Throw New Exception("Result content was empty.")
                End If

                Dim resultJson = JsonConvert.DeserializeObject(Of JObject)(pluginsJson)
                If resultJson Is Nothing Then
                    Throw New Exception("Result content has invalid json.")
                End If
                ' Any entries under errors abort the load before data is read.
                HandleError(resultJson.SelectToken("errors"), True)
                Dim host = resultJson.SelectToken("data").ToObject(Of FrameworkHost)
                ' Must be set before RuntimePath and GetConfigPath are used just below, since both
                ' derive from it.
                host.EndPoint = endpoint
                If Not IO.Directory.Exists(host.RuntimePath) Then
                    IO.Directory.CreateDirectory(host.RuntimePath)
                End If
                'save remote config to the local config file, so it is updated whenever dependencies change
                Serializers.ObjectToJsonFile(host, FrameworkHost.GetConfigPath(host.EndPoint))
                Return host
            End Using
        Catch ex As Exception
            Logger.Write(ex, "", False)
            If notifyUserOnError Then
                MessageBox.Show("The framework host could not be reached. Please make sure your network security is allowed to access the framework host.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            End If
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Each error contributes its errorType line, its message line and a blank line, so two errors
    ''' give six lines thrown as one exception message. With throwError False, nothing is raised or
    ''' returned.
    ''' </summary>
    Public Shared Sub HandleError(ByVal errorTokens As JToken, Optional throwError As Boolean = True)
        Dim errorStr As String = String.Empty

        If errorTokens IsNot Nothing AndAlso errorTokens.Count > 0 Then
            Dim errorBuilder = New StringBuilder()
            For Each errorToken As JToken In errorTokens
                errorBuilder.AppendLine(errorToken("errorType").ToString())
                errorBuilder.AppendLine(errorToken("message").ToString())
                errorBuilder.AppendLine()
            Next
            errorStr = errorBuilder.ToString()
        End If

        If Not String.IsNullOrEmpty(errorStr) AndAlso throwError Then
            Throw New Exception(errorStr)
        End If
    End Sub

#End Region

End Class
