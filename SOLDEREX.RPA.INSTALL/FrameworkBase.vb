' Serves as the base for installable framework items, with derived plugin and patch types
' registered for XML and data-contract serialization. Descriptive properties raise change
' notifications through NotifyChanged so bound views refresh, while Status, StatusMessage and
' Progress carry runtime state that Json.NET skips. Packages are zip files named by their
' checksum: GetRepositoryURI builds the remote address, GetFilePath the local path, and
' IsDownloaded and IsValidSignature check a local copy against that checksum. Download fetches a
' package synchronously while raising progress events, and IsBeingUsed and TerminateProcesses
' find, or kill, processes of two fixed names whose command lines contain both given IDs.
Imports System.ComponentModel
Imports System.Management
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports SOLDEREX.COMMON.LOG

<KnownType(GetType(FrameworkPlugin))>
<KnownType(GetType(FrameworkPatch))>
<XmlInclude(GetType(FrameworkPlugin))>
<XmlInclude(GetType(FrameworkPatch))>
Public Class FrameworkBase
    Inherits INPCBase

    ''' <summary>
    ''' Raised per instance on each progress change in Download and through On_Download; percent is
    ''' the whole-number percentage, or 0 when the size is unknown.
    ''' </summary>
    Public Event OnDownload(Message As String, percent As Integer)

    ''' <summary>
    ''' Shared, so one subscriber receives progress text from every instance, including several
    ''' downloading at once.
    ''' </summary>
    Public Shared Event OnProgressMessageHandlerRDA(msg As String)

#Region "Properties"
    ''' <summary>
    ''' Starts as a fresh GUID so each new item has an ID before any is assigned or deserialized.
    ''' </summary>
    Dim pID As String = Guid.NewGuid.ToString

    <[ReadOnly](True)>
    Public Property ID() As String
        Get
            ' Parsing and reformatting gives the standard lower-case hyphenated form, so a stored
            ' value that is not a GUID makes this getter throw.
            Return Guid.Parse(pID).ToString
        End Get
        Set(ByVal value As String)
            pID = value
            NotifyChanged("ID")
        End Set
    End Property

    Private pName As String
    <[ReadOnly](True)>
    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(ByVal value As String)
            pName = value
            NotifyChanged("Name")
            ' MaskName is derived from Name, so bound views must be told that it changed too.
            NotifyChanged("MaskName")
        End Set
    End Property

    ''' <summary>
    ''' Every GetRandomString call on this instance uses this one generator, so successive masks
    ''' draw from a single sequence.
    ''' </summary>
    Dim randomGenerator As New Random

    <[ReadOnly](True)>
    Public ReadOnly Property MaskName() As String
        Get
            Try
                ' Only an exact FrameworkPatch is masked; subclasses of it and plugins show Name
                ' unchanged. The result is six random characters plus the last six of Name, so it
                ' is always 12 long, e.g. a 20-character name ending in A1B2C3 becomes something
                ' like Q7ZK0MA1B2C3.
                If GetType(FrameworkPatch).Equals(Me.GetType) Then
                    Return GetRandomString(6) & Name.Substring(Name.Length - 6)
                End If
            Catch ex As Exception

            End Try
            ' Reached for non-patches and when Substring fails, e.g. a Name shorter than six
            ' characters or Nothing, so masking falls back to Name without an error.
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Each character is picked uniformly from the 36 upper-case letters and digits; a zero or
    ''' negative length yields an empty string because the loop does not run.
    ''' </summary>
    Public Function GetRandomString(length As Integer)
        Dim validChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"

        Dim sb As New StringBuilder

        For i = 1 To length
            sb.Append(validChars.Substring(randomGenerator.Next(0, validChars.Length), 1))
        Next

        Return sb.ToString
    End Function

    Private pDescription As String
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

    Private pCategory As String = "General"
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

    Private pAuthor As String = "DorviLio"
    <[ReadOnly](True)>
    Public Property Author() As String
        Get
            Return pAuthor
        End Get
        Set(ByVal value As String)
            pAuthor = value
            NotifyChanged("Author")
        End Set
    End Property

    Private pInstallOrder As Integer = 1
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

    Private pLicenceType As String = "DorviLio License"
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

    Private pLicenceInfo As String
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

    Private pObsolete As Boolean = False
    <[ReadOnly](True)>
    Public Property Obsolete() As Boolean
        Get
            Return pObsolete
        End Get
        Set(ByVal value As Boolean)
            pObsolete = value
            NotifyChanged("Obsolete")
        End Set
    End Property

    Private pDemised As Boolean = False
    <[ReadOnly](True)>
    Public Property Demised() As Boolean
        Get
            Return pDemised
        End Get
        Set(ByVal value As Boolean)
            pDemised = value
            NotifyChanged("Demised")
        End Set
    End Property

    ''' <summary>
    ''' JsonIgnore keeps this runtime state out of Json.NET output, so a reloaded item starts with
    ''' an empty status.
    ''' </summary>
    Private pStatus As String = String.Empty
    <Browsable(False)>
    <JsonIgnore()>
    Public Property Status() As String
        Get
            Return pStatus
        End Get
        Set(ByVal value As String)
            pStatus = value
            NotifyChanged("Status")
        End Set
    End Property

    Private pStatusMessage As String = String.Empty
    <Browsable(False)>
    <JsonIgnore()>
    Public Property StatusMessage() As String
        Get
            Return pStatusMessage
        End Get
        Set(ByVal value As String)
            pStatusMessage = value
            NotifyChanged("StatusMessage")
        End Set
    End Property

    Private pProgress As String = String.Empty
    <Browsable(False)>
    <JsonIgnore()>
    Public Property Progress() As String
        Get
            Return pProgress
        End Get
        Set(ByVal value As String)
            pProgress = value
            NotifyChanged("Progress")
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Removes one trailing slash so the result has no doubled separator, e.g. repo/ with signature
    ''' abc gives repo/abc.zip; only a single slash is removed.
    ''' </summary>
    Public Shared Function GetRepositoryURI(respositoryURL As String, signature As String) As String
        If respositoryURL.EndsWith("/") Then
            respositoryURL = respositoryURL.Substring(0, respositoryURL.Length - 1)
        End If
        Return String.Format("{0}/{1}.zip", respositoryURL, signature)
    End Function
    ''' <summary>
    ''' Local packages sit directly in the host's repository folder under their signature, e.g.
    ''' signature abc maps to that folder plus \abc.zip.
    ''' </summary>
    Protected Friend Function GetFilePath(fileSignature As String) As String
        Return String.Concat(FrameworkHost.LocalRepositoryPath, "\", fileSignature, ".zip")
    End Function
    Protected Friend Function IsValidSignature(fileSignature As String) As String
        Dim filePath = GetFilePath(fileSignature)
        If My.Computer.FileSystem.FileExists(filePath) Then
            ' The signature doubles as the expected checksum, so a file is valid only when its
            ' recomputed checksum exactly matches its own name (case-sensitive); a missing file or
            ' an empty checksum counts as invalid.
            Dim checkSum = Utils.GetChecksumBuffered(filePath)
            If Not String.IsNullOrEmpty(checkSum) AndAlso checkSum.Equals(fileSignature) Then
                Return True
            End If
        End If
        Return False
    End Function
    Protected Friend Function Download(resourceUrl As String, fileSignature As String) As Boolean
        ' Fails early with a status message instead of starting a request with no network.
        If Not My.Computer.Network.IsAvailable Then
            Status = "Failed"
            StatusMessage = "Internet is not available to download plugin."
            Return False
        End If
        Using client As New WebClient
            client.UseDefaultCredentials = True
            ' NoCacheNoStore forces a fresh copy from the server instead of a cached response.
            client.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)
            Status = "Downloading"
            Dim downloadCompleted As Boolean = False
            Dim downloadHandled As Boolean = False
            Dim localFilePath As String = GetFilePath(fileSignature)
            ' Removes any old copy first so the existence check after waiting reflects only this
            ' download.
            If My.Computer.FileSystem.FileExists(localFilePath) Then
                My.Computer.FileSystem.DeleteFile(localFilePath)
            End If

            AddHandler client.DownloadProgressChanged,
                Sub(sender, e)
                    ' A server that sends no length gives a total of -1, so no percentage is known.
                    Dim percent As Double = If(e.TotalBytesToReceive > 0, Double.Parse(e.BytesReceived.ToString()) / Double.Parse(e.TotalBytesToReceive.ToString()) * 100.0, 0)
                    ' Example: 512 of 2048 bytes gives 25; the completion flag set here is
                    ' overwritten after the wait by the file-existence check.
                    If (percent >= 100) Then downloadCompleted = True
                    Dim strCurrentSize As String = ToPrettySize(e.BytesReceived, 0)
                    Dim strTotalSize As String = ToPrettySize(e.TotalBytesToReceive, 0)
                    ' Truncates rather than rounds, so 99.9 percent reports 99.
                    Dim percentDone As String = Integer.Parse(Math.Truncate(percent).ToString())
                    Progress = percentDone & "%"
                    RaiseEvent OnDownload($"Downloading {MaskName} - {strCurrentSize} of {strTotalSize}.", percentDone)
                    RaiseEvent OnProgressMessageHandlerRDA($"Downloading {MaskName} - {strCurrentSize} of {strTotalSize} ({percentDone}%).")
                End Sub

            AddHandler client.DownloadFileCompleted,
                Sub(sender, e)
                    ' On error the partial file is deleted, which makes the existence check below
                    ' return False.
                    If e.Error IsNot Nothing Then
                        '--- delete any corrupted file
                        If My.Computer.FileSystem.FileExists(localFilePath) Then
                            My.Computer.FileSystem.DeleteFile(localFilePath)
                        End If
                        Status = "Failed"
                        StatusMessage = e.Error.Message
                        ' downloadHandled must be set on every path, or the polling loop below
                        ' never ends.
                        downloadHandled = True
                        Exit Sub
                    End If
                    Status = "Download is complete"
                    downloadHandled = True
                End Sub

            client.DownloadFileAsync(New Uri(resourceUrl), localFilePath)
            ' Blocks the caller, polling every 500 ms, so the method stays synchronous for its
            ' callers. It waits for the completed handler, which runs after IsBusy turns False.
            While client.IsBusy OrElse Not downloadHandled
                Threading.Thread.Sleep(500)
            End While
            ' Success is judged only by the file existing, since the error path deletes it; the
            ' checksum is not checked here, which is IsValidSignature's job.
            downloadCompleted = My.Computer.FileSystem.FileExists(localFilePath)
            Return downloadCompleted
        End Using
    End Function
    Protected Friend Function IsDownloaded(fileSignature As String) As Boolean
        ' Creates the repository folder on first use, so later downloads have somewhere to write.
        If Not My.Computer.FileSystem.DirectoryExists(FrameworkHost.LocalRepositoryPath) Then
            My.Computer.FileSystem.CreateDirectory(FrameworkHost.LocalRepositoryPath)
        End If
        Return IsValidSignature(fileSignature)
    End Function
    Protected Friend Function IsBeingUsed(environmentID As String, runtimeid As String) As Boolean
        ' Matches processes by either of two exact names, then requires both IDs in the command
        ' line; Contains is a substring test, so an ID that is part of a longer one also matches.
        Dim processList = Process.GetProcesses().Where(Function(p)
                                                           If p.ProcessName.Equals("SOLDEREX.RPASTUDIO") _
                                                               Or p.ProcessName.Equals("SOLDEREX.ROBOT") Then
                                                               Dim cmdLine = FrameworkBase.GetCommandLineArgs(p)
                                                               Return cmdLine.Contains(environmentID) AndAlso cmdLine.Contains(runtimeid)
                                                           End If
                                                           Return False
                                                       End Function)
        ' Where never returns Nothing, so this is true exactly when at least one process matched.
        Return Not processList Is Nothing AndAlso processList.Count > 0
    End Function
    Private Shared Function GetCommandLineArgs(process As Process) As String
        ' Starts with the executable path, then appends each WMI CommandLine value for that
        ' process ID, each followed by a space, so the IDs may match in either the path or the
        ' arguments.
        Dim cmdLine As New StringBuilder(process.MainModule.FileName)
        cmdLine.Append(" ")
        Using searcher As New ManagementObjectSearcher("SELECT CommandLine FROM Win32_Process WHERE ProcessId = " & process.Id)
            For Each wmiProcess In searcher.Get()
                cmdLine.Append(wmiProcess("CommandLine"))
                cmdLine.Append(" ")
            Next
        End Using
        Return cmdLine.ToString()
    End Function
    Protected Friend Function TerminateProcesses(environmentID As String, runtimeid As String) As Boolean
        Try

            ' The query is lazy, so command lines are read while the loop below enumerates and
            ' kills the matches.
            Dim processList = Process.GetProcesses().Where(Function(p) As Boolean
                                                               Return (p.ProcessName.Equals("SOLDEREX.RPASTUDIO") _
                                                               Or p.ProcessName.Equals("SOLDEREX.ROBOT")) _
                                                               AndAlso FrameworkBase.GetCommandLineArgs(p).Contains(environmentID) _
                                                               AndAlso FrameworkBase.GetCommandLineArgs(p).Contains(runtimeid)
                                                           End Function)
            If Not processList Is Nothing Then
                For Each proc In processList
                    proc.Kill()
                Next
            End If
            ' True even when nothing matched; False only when an exception was caught and logged,
            ' which also stops any remaining kills.
            Return True
        Catch ex As Exception
            Logger.Write(ex, "An exception while tring to terminate dependant processes before installation.", False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Lets derived classes raise OnDownload, since a VB event can only be raised by its declaring
    ''' class.
    ''' </summary>
    Protected Friend Sub On_Download(Message As String, percent As Integer)
        RaiseEvent OnDownload(Message, percent)
    End Sub

#End Region

End Class
