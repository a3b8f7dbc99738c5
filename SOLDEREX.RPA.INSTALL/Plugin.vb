Imports SOLDEREX.COMMON.LOG
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports System.ComponentModel
''' <summary>
''' This class has all plugin related properties like ID, Name, Version etc. It also implements the plugin operations like download/install and delete through <see cref="SoftwareUpdater"/>
''' </summary>
Public Class Plugin
    Inherits INPCBase
    ''' <summary>
    ''' Backing fields for the properties below; most setters store the value and then raise
    ''' PropertyChanged with the property's name, so bound views refresh.
    ''' </summary>
    Private pID As String
    Private pName As String
    Private pVersion As String
    Private pDescription As String
    Private pCategory As String = "General"
    Private pAuthor As String
    Private pReleaseDate As Date
    Private _IsDefault As Boolean = False
    Private _Mandatory As Boolean = False
    Private pSignature As String
    Private pLicenceType As String = "DorviLio License"
    Private pLicenceInfo As String
    Private pInstallLocation As String
    Private pUrl As String = "https://cdn.packages.example/downloads/packages"
    Private pInstallOrder As Integer
    Private pIsPlugin As Boolean
    Private pIsPatch As Boolean
    ''' <summary>
    ''' Created empty, so SupportedRuntimeVersions is never Nothing unless a caller assigns Nothing
    ''' through its setter.
    ''' </summary>
    Private _SupportedRuntimeVersions As New ObjectModel.ObservableCollection(Of String)
    Private pInstalledDate As Date
    Private pInstalled As Boolean
    Private pIsBusy As Boolean
    Private pDownloadFailedAttempts As Integer
    Private pInstallFailedAttempts As Integer
    ''' <summary>
    ''' WithEvents lets the Handles clauses on OnCmdDownLoadPlugin and OnCmdDeletePlugin receive
    ''' each command's OnCommand event.
    ''' </summary>
    Private WithEvents pCmdDownLoadPlugin As New Command
    Private WithEvents pCmdDeletePlugin As New Command
    Private _DownloadProgress As Integer = 0
    Private _ProgressMessage As String

    ''' <summary>
    ''' Hidden from property grids and skipped by both serializers, so commands are never written
    ''' with the plugin's data.
    ''' </summary>
    <Browsable(False)>
    <XmlIgnore, JsonIgnore>
    Public ReadOnly Property CmdDownLoadPlugin() As Command
        Get
            Return pCmdDownLoadPlugin
        End Get
    End Property
    ''' <summary>
    ''' Replaces any entry with this ID in the shared SoftwareUpdater.Plugins list with this
    ''' instance and saves the config on the calling thread, then downloads and installs on a
    ''' BackgroundWorker. IsBusy is True for the whole run and is cleared on every exit path.
    ''' </summary>
    Private Sub OnCmdDownLoadPlugin(param As Object) Handles pCmdDownLoadPlugin.OnCommand
        Try
            IsBusy = True
            ' ToList builds a separate list first, so removing from SoftwareUpdater.Plugins below
            ' does not alter the sequence being enumerated.
            Dim _prev As List(Of Plugin) = SoftwareUpdater.Plugins.Where(Function(p) p.ID.Equals(ID)).ToList
            If _prev IsNot Nothing Then
                For Each previousPlugin In _prev
                    SoftwareUpdater.Plugins.Remove(previousPlugin)
                Next
            End If
            ' Adding this instance before SaveConfig means the saved config already lists the
            ' plugin while its download is still running.
            SoftwareUpdater.Plugins.Add(Me)
            SoftwareUpdater.SaveConfig()
            Dim _worker As New BackgroundWorker

            ' DoWork runs on a background thread, so every property change raised from here, such
            ' as ProgressMessage and IsBusy, reaches PropertyChanged handlers on that thread.
            AddHandler _worker.DoWork,
            Sub(s, e)
                Try
                    Dim _task As Plugin = e.Argument
                    ' The delete worker locks the same list object, so downloads, installs and
                    ' deletes started from these commands run one at a time across all plugins.
                    SyncLock SoftwareUpdater.Plugins
                        If Not SoftwareUpdater.IsDownloaded(_task) Then

                            ' Progress handlers are attached only around this Download call and
                            ' detached in Finally, so later downloads of other plugins do not
                            ' update this instance.
                            AddHandler SoftwareUpdater.OnProgress, AddressOf OnProgress
                            AddHandler SoftwareUpdater.OnProgressMessage, AddressOf OnProgressMessage

                            Try
                                SoftwareUpdater.Download(_task)
                            Catch ex As Exception
                                ' A download exception is only shown as a message; the
                                ' IsDownloaded check below then decides between installing and
                                ' counting a failed download.
                                ProgressMessage = ex.Message
                            Finally
                                RemoveHandler SoftwareUpdater.OnProgress, AddressOf OnProgress
                                RemoveHandler SoftwareUpdater.OnProgressMessage, AddressOf OnProgressMessage
                            End Try

                        End If
                        ' Re-checked after the attempt: for example, if Download threw and nothing
                        ' was saved, IsDownloaded is still False and DownloadFailedAttempts goes
                        ' from 0 to 1. An exception thrown by Install instead reaches the outer
                        ' Catch and raises InstallFailedAttempts.
                        If SoftwareUpdater.IsDownloaded(_task) Then
                            SoftwareUpdater.Install(_task)
                        Else
                            DownloadFailedAttempts += 1
                        End If
                    End SyncLock
                Catch ex As Exception
                    InstallFailedAttempts += 1
                    ProgressMessage = ex.Message
                Finally
                    ' IsBusy is cleared here and again in RunWorkerCompleted, so listeners may see
                    ' the False notification twice.
                    IsBusy = False
                End Try
            End Sub

            AddHandler _worker.RunWorkerCompleted,
            Sub(s, e)
                Try
                    IsBusy = False
                Catch ex As Exception
                End Try
            End Sub

            ' Me is passed as the argument, so _task in DoWork is this same instance.
            _worker.RunWorkerAsync(Me)

        Catch ex As Exception
            ' Reached when something fails before the worker starts, such as SaveConfig; without
            ' this, IsBusy would stay True.
            IsBusy = False
            ProgressMessage = ex.Message
        End Try

    End Sub
    <Browsable(False)>
    <XmlIgnore, JsonIgnore>
    Public ReadOnly Property CmdDeletePlugin() As Command
        Get
            Return pCmdDeletePlugin
        End Get
    End Property
    ''' <summary>
    ''' Removes every entry with this ID from the shared list, saves and refreshes the local config
    ''' on the calling thread, then calls SoftwareUpdater.Delete on a BackgroundWorker. A failed
    ''' delete only sets ProgressMessage; no failure counter is raised.
    ''' </summary>
    Private Sub OnCmdDeletePlugin(param As Object) Handles pCmdDeletePlugin.OnCommand
        Try
            IsBusy = True
            Dim _prev As List(Of Plugin) = SoftwareUpdater.Plugins.Where(Function(p) p.ID.Equals(ID)).ToList
            If _prev IsNot Nothing Then
                For Each previousPlugin In _prev
                    SoftwareUpdater.Plugins.Remove(previousPlugin)
                Next
                SoftwareUpdater.SaveConfig()
                SoftwareUpdater.RefreshLocalConfig()
            End If
            Dim _worker As New BackgroundWorker
            AddHandler _worker.DoWork,
            Sub(s, e)
                Try
                    Dim _task As Plugin = e.Argument
                    ' Holds the lock shared with the download worker, so a delete waits while any
                    ' download or install started from these commands is running.
                    SyncLock SoftwareUpdater.Plugins
                        SoftwareUpdater.Delete(_task)
                    End SyncLock
                Catch ex As Exception
                    ProgressMessage = ex.Message
                End Try
            End Sub
            AddHandler _worker.RunWorkerCompleted,
            Sub(s, e)
                Try
                    ' IsBusy is cleared only when the worker completes.
                    IsBusy = False
                Catch ex As Exception
                End Try
            End Sub
            _worker.RunWorkerAsync(Me)


        Catch ex As Exception
            IsBusy = False
            ProgressMessage = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' ID matches entries in SoftwareUpdater.Plugins during download and delete. The ReadOnly and
    ''' Browsable attributes on these properties affect only property grids; the setters remain
    ''' public.
    ''' </summary>
    <[ReadOnly](True)>
    Public Property ID() As String
        Get
            Return pID
        End Get
        Set(ByVal value As String)
            pID = value
            NotifyChanged("ID")
        End Set
    End Property
    <[ReadOnly](True)>
    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(ByVal value As String)
            pName = value
            NotifyChanged("Name")
        End Set
    End Property
    <[ReadOnly](True)>
    Public Property Version() As String
        Get
            Return pVersion
        End Get
        Set(ByVal value As String)
            pVersion = value
            NotifyChanged("Version")
        End Set
    End Property
    <[ReadOnly](True)>
    Public Property Description() As String
        Get
            Return pDescription
        End Get
        Set(ByVal value As String)
            pDescription = value
            NotifyChanged("Description")
        End Set
    End Property

    <[ReadOnly](True)>
    Public Property Category() As String
        Get
            Return pCategory
        End Get
        Set(ByVal value As String)
            pCategory = value
            NotifyChanged("Category")
        End Set
    End Property
    <[ReadOnly](True)>
    Public Property Author() As String
        Get
            ' A null or empty author reads as a fixed placeholder, so any serializer that reads
            ' this getter writes the placeholder rather than an empty value.
            If String.IsNullOrEmpty(pAuthor) Then
                Return "Some Author"
            Else
                Return pAuthor
            End If

        End Get
        Set(ByVal value As String)
            pAuthor = value
            NotifyChanged("Author")
        End Set
    End Property
    <[ReadOnly](True)>
    Public Property ReleaseDate() As Date
        Get
            Return pReleaseDate
        End Get
        Set(ByVal value As Date)
            pReleaseDate = value
            NotifyChanged("ReleaseDate")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    Public Property IsDefault() As Boolean
        Get
            Return _IsDefault
        End Get
        Set(ByVal value As Boolean)
            _IsDefault = value
            NotifyChanged("IsDefault")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    Public Property Mandatory() As Boolean
        Get
            Return _Mandatory
        End Get
        Set(ByVal value As Boolean)
            _Mandatory = value
            NotifyChanged("Mandatory")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    Public Property Signature() As String
        Get
            Return pSignature
        End Get
        Set(ByVal value As String)
            pSignature = value
            NotifyChanged("Signature")
        End Set
    End Property
    <[ReadOnly](True)>
    Public Property LicenceType() As String
        Get
            Return pLicenceType
        End Get
        Set(ByVal value As String)
            pLicenceType = value
            NotifyChanged("LicenceType")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    Public Property LicenceInfo() As String
        Get
            Return pLicenceInfo
        End Get
        Set(ByVal value As String)
            pLicenceInfo = value
            NotifyChanged("LicenceInfo")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    Public Property InstallLocation() As String
        Get
            Return pInstallLocation
        End Get
        Set(ByVal value As String)
            pInstallLocation = value
            NotifyChanged("InstallLocation")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    Public Property Url() As String
        Get
            Return pUrl
        End Get
        Set(ByVal value As String)
            pUrl = value
            NotifyChanged("Url")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    Public Property InstallOrder() As Integer
        Get
            Return pInstallOrder
        End Get
        Set(ByVal value As Integer)
            pInstallOrder = value
            NotifyChanged("InstallOrder")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    Public Property IsPlugin() As Boolean
        Get
            Return pIsPlugin
        End Get
        Set(ByVal value As Boolean)
            pIsPlugin = value
            NotifyChanged("IsPlugin")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    Public Property IsPatch() As Boolean
        Get
            Return pIsPatch
        End Get
        Set(ByVal value As Boolean)
            pIsPatch = value
            NotifyChanged("IsPatch")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other setters, this one raises no PropertyChanged, so replacing the whole
    ''' collection goes unnoticed by bindings; changes to items inside it are reported by the
    ''' collection's own events.
    ''' </summary>
    Public Property SupportedRuntimeVersions() As ObjectModel.ObservableCollection(Of String)
        Get
            Return _SupportedRuntimeVersions
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of String))
            _SupportedRuntimeVersions = value
        End Set
    End Property

    <[ReadOnly](True)>
    Public Property InstalledDate() As Date
        Get
            Return pInstalledDate
        End Get
        Set(ByVal value As Date)
            pInstalledDate = value
            NotifyChanged("InstalledDate")
        End Set
    End Property
    ''' <summary>
    ''' Installed and the properties below are run-time state excluded from JSON and XML
    ''' serialization, so a plugin read back from saved data starts with these at their defaults.
    ''' </summary>
    <[ReadOnly](True)>
    <Browsable(False)>
    <JsonIgnore, XmlIgnore>
    Public Property Installed() As Boolean
        Get
            Return pInstalled
        End Get
        Set(ByVal value As Boolean)
            pInstalled = value
            NotifyChanged("Installed")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    <JsonIgnore, XmlIgnore>
    Public Property IsBusy() As Boolean
        Get
            Return pIsBusy
        End Get
        Set(ByVal value As Boolean)
            pIsBusy = value
            NotifyChanged("IsBusy")
        End Set
    End Property
    ''' <summary>
    ''' Raised by the download worker only when a plugin is still not downloaded after an attempt;
    ''' the value is never reset in this class.
    ''' </summary>
    <[ReadOnly](True)>
    <Browsable(False)>
    <JsonIgnore, XmlIgnore>
    Public Property DownloadFailedAttempts() As Integer
        Get
            Return pDownloadFailedAttempts
        End Get
        Set(ByVal value As Integer)
            pDownloadFailedAttempts = value
            NotifyChanged("DownloadFailedAttempts")
        End Set
    End Property
    ''' <summary>
    ''' Raised when the worker's outer Catch runs, chiefly when Install throws; never reset in this
    ''' class.
    ''' </summary>
    <[ReadOnly](True)>
    <Browsable(False)>
    <JsonIgnore, XmlIgnore>
    Public Property InstallFailedAttempts() As Integer
        Get
            Return pInstallFailedAttempts
        End Get
        Set(ByVal value As Integer)
            pInstallFailedAttempts = value
            NotifyChanged("InstallFailedAttempts")
        End Set
    End Property
    <[ReadOnly](True)>
    <Browsable(False)>
    <JsonIgnore, XmlIgnore>
    Public Property DownloadProgress() As Integer
        Get
            ' Set only by OnProgress and not reset between downloads, so a new run starts by
            ' showing the previous percentage.
            Return _DownloadProgress
        End Get
        Set(ByVal value As Integer)
            _DownloadProgress = value
            NotifyChanged("DownloadProgress")
        End Set
    End Property

    <[ReadOnly](True)>
    <Browsable(False)>
    <JsonIgnore, XmlIgnore>
    Public Property ProgressMessage() As String
        Get
            Return _ProgressMessage
        End Get
        Set(ByVal value As String)
            _ProgressMessage = value
            NotifyChanged("ProgressMessage")
        End Set
    End Property

    ''' <summary>
    ''' Ignores downloadPlugin, so any progress raised while the handler is attached is shown on
    ''' this instance. For downloaded "1.2 MB", totalSize "5 MB" and percent 24, the message becomes
    ''' "Downloaded 1.2 MB of 5 MB" and DownloadProgress 24.
    ''' </summary>
    Private Sub OnProgress(downloadPlugin As Plugin, ByVal downloaded As String, ByVal totalSize As String, ByVal percent As Integer)
        ProgressMessage = "Downloaded " + downloaded + " of " + totalSize
        DownloadProgress = percent
    End Sub

    ''' <summary>
    ''' Passes the updater's status text straight through to ProgressMessage.
    ''' </summary>
    Private Sub OnProgressMessage(ByVal msg As String)
        ProgressMessage = msg
    End Sub


End Class
