' Writes leveled log entries as tagged lines to timestamped files and keeps an XML settings file
' beside them that sets the level. The shared constructor fixes the folder, the first file name
' and the settings file, then rotates an oversized current log. Each Write call hands level
' filtering and formatting to an asynchronous delegate, which calls WriteToFile under one lock.
' WriteToFile starts a new file past 25 KB and opens each new file with a machine-information
' header, while Purge deletes logs by age.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports SOLDEREX.COMMON
Imports System.Xml.Serialization
Imports System.Diagnostics

''' <summary>
''' Lower values are more severe, and Write keeps an entry only when its level is at or below
''' LogMode, so Info (3) keeps Error, Exception, Warning and Info but drops Verbose (4).
''' </summary>
Public Enum LogMsgType

    [Error] = 0
    [Exception] = 1
    Warning = 2
    Info = 3
    Verbose = 4

End Enum

''' <summary>
''' Read from and written to the settings file in the logs folder; when that file is missing, it is
''' created from a fresh instance, so the level starts at Info.
''' </summary>
Public Class LogSettings
    Private _LogMode As LogMsgType = LogMsgType.Info

    <XmlElement("LogMode")>
    Public Property LogMode() As LogMsgType
        Get
            Return _LogMode
        End Get
        Set(ByVal value As LogMsgType)
            _LogMode = value
        End Set
    End Property

End Class

Public Class Logger

    ''' <summary>
    ''' Raised synchronously on the caller's thread by Write when NotifyUser is True, whether or not
    ''' the level filter keeps the entry.
    ''' </summary>
    Public Shared Event NotifyUser As NotifyUserEventHandler

    Public Delegate Sub NotifyUserEventHandler(ByVal Msg As String)

    ''' <summary>
    ''' Uses the common application data folder when the user profile path contains the system
    ''' folder path, otherwise the user profile; Initialize can replace it.
    ''' </summary>
    Public Shared Property LogsDirectory As String = If(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile).Contains(Environment.GetFolderPath(Environment.SpecialFolder.System)), Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)) & "\DorviLio RPA Logs"
    ''' <summary>
    ''' Replaced by Initialize and by WriteToFile on rollover; built from the friendly name and a
    ''' timestamp to the second.
    ''' </summary>
    Public Shared Property LogFileName As String
    Public Shared Property SettingsFileName As String = "LOGSETTINGS.xml"

    ''' <summary>
    ''' Purge treats zero or a negative value as 7 days.
    ''' </summary>
    Public Shared Property LogsRetentionDays As Integer
    ''' <summary>
    ''' Lookup key for the friendly application name used in file names.
    ''' </summary>
    Private Shared Property Source As String = Process.GetCurrentProcess().MainModule.ModuleName.ToUpper()
    Private Shared Property AssemblyName As String
    Private Shared ReadOnly LogFileLock As New Object

    Public Shared isVerbose As Boolean = False
    Private Shared _LogSettings As LogSettings

    ''' <summary>
    ''' Loaded lazily on the first read, which Write performs on its worker thread; a load that
    ''' throws is ignored and replaced by defaults, which are then saved to the file.
    ''' </summary>
    Public Shared Property LogModeSettings() As LogSettings
        Get
            'Here we try and Create a LogSettings file if it DOES NOT exist.
            'This will always be Loaded first
            'We do this at runtime rather than design time
            'to avoid breaking the host app if the file can NOT be created.
            If _LogSettings Is Nothing Then

                'Try to Load the objects from file.
                Try

                    _LogSettings = CType(Common.XMLFileToObject(LogsDirectory + "\" + SettingsFileName, GetType(LogSettings)),
                                 LogSettings)

                Catch ex As Exception
                    'The object must not exist in file.
                End Try


                'The file must not exist. so Create an Instance.
                If _LogSettings Is Nothing Then

                    'Instantiate a new LogSettings object
                    _LogSettings = New LogSettings
                    'This will create the object if it does NOT exist
                    Common.ObjectToXMLFile(_LogSettings, GetType(LogSettings), LogsDirectory + "\" + SettingsFileName)


                End If

            End If


            Return _LogSettings
        End Get

        Set(ByVal Value As LogSettings)
            ' Only a missing file is written, so the setter never overwrites an existing settings
            ' file.
            _LogSettings = Value

            'Since it is possible that the property be updated 
            'independently of the LOGSETTINGS.xml file. 
            'Lets check for the file and create it if it is NOT there.
            If Not File.Exists(LogsDirectory + "\" + SettingsFileName) Then
                Common.ObjectToXMLFile(_LogSettings, GetType(LogSettings), LogsDirectory + "\" + SettingsFileName)
            End If
        End Set

    End Property

    ''' <summary>
    ''' Shared field initializers run before this body, so LogsDirectory already holds its default
    ''' path.
    ''' </summary>
    Shared Sub New()
        Initialize(LogsDirectory)
    End Sub

    ''' <summary>
    ''' If the new folder already has a settings file, any level cached from an earlier folder stays
    ''' in use, because the cache is reset only when the file is absent.
    ''' </summary>
    Shared Sub Initialize(ByVal LogDirectory As String)
        Dim AppFriendlyName As String = ""
        Common.UserFriendlyName.TryGetValue(Source, AppFriendlyName)
        LogsDirectory = LogDirectory
        If Not My.Computer.FileSystem.DirectoryExists(LogsDirectory) Then
            My.Computer.FileSystem.CreateDirectory(LogsDirectory)
        End If

        ' The month abbreviation follows the current culture, and two starts within the same
        ' second produce the same name.
        Logger.LogFileName = AppFriendlyName & "_" & DateTime.Now.ToString("ddMMMyyyy HHmmss") & ".log"

        If Not File.Exists(LogsDirectory + "\" + SettingsFileName) Then
            ' Assigning through the property saves the default file, because the setter writes
            ' whenever the file is missing.
            LogModeSettings = New LogSettings
        End If

        Logger.CleanupLogs()

    End Sub

    ''' <summary>
    ''' The message is joined to the formatted exception with no separator and logged at Exception
    ''' level, which passes for every LogMode except Error.
    ''' </summary>
    Shared Sub Write(ByVal exception As Exception, Optional ByVal Message As String = "", Optional ByVal NotifyUser As Boolean = False)
        Logger.Write(Message & Logger.FormatException(exception), LogMsgType.Exception, NotifyUser)
    End Sub

    Shared Sub WriteError(ByVal Msg As String)
        Logger.Write(Msg, LogMsgType.Error)
    End Sub

    ''' <summary>
    ''' Describes the last frame of the exception's stack trace, its message and trace, and nests
    ''' inner exceptions recursively; a null exception returns an empty string, which ends the
    ''' recursion. A frame lookup that throws, for example on an exception with no frames, yields
    ''' Nothing through [Try].Get, and any other failure returns an empty string.
    ''' </summary>
    Shared Function FormatException(ByVal ex As Exception) As String
        Try
            If ex IsNot Nothing Then
                Dim stackTrace = New StackTrace(ex, True)
                Dim stackFrame As StackFrame = CType([Try].Get(Function() stackTrace.GetFrame(stackTrace.FrameCount - 1)), StackFrame)
                Dim fileName As String = [Try].Get(Function() stackFrame.GetFileName())
                Dim methodName As String = [Try].Get(Function() stackFrame.GetMethod().Name)
                Dim position As String = [Try].Get(Function() stackFrame.GetFileLineNumber() & "," & stackFrame.GetFileColumnNumber())
                Return String.Format("<Exception Position='{0}' methodName='{1}' fileName='{2}'><Message>{3}</Message><StackTrace>{4}</StackTrace>{5}</Exception>",
                                       position, methodName, fileName, ex.Message, ex.StackTrace, Logger.FormatException(ex.InnerException))
            End If
        Catch
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' Returns the chain of messages only, so an outer "A" wrapping an inner "B" gives "A", two
    ''' line breaks, then "B".
    ''' </summary>
    Shared Function FormatExceptionAsString(ByVal ex As Exception) As String
        Try
            If ex IsNot Nothing Then
                Dim stackTrace = New StackTrace(ex, True)
                Dim stackFrame As StackFrame = CType([Try].Get(Function() stackTrace.GetFrame(stackTrace.FrameCount - 1)), StackFrame)
                Dim fileName As String = [Try].Get(Function() stackFrame.GetFileName())
                Dim methodName As String = [Try].Get(Function() stackFrame.GetMethod().Name)
                Dim position As String = [Try].Get(Function() stackFrame.GetFileLineNumber() & "," & stackFrame.GetFileColumnNumber())
                Dim subException As String = Logger.FormatExceptionAsString(ex.InnerException)
                Return String.Format("{0}{1}", ex.Message,
                                     If(Not String.IsNullOrEmpty(subException), vbNewLine & vbNewLine & subException, ""))
            End If
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the SYS attribute from the caller's thread id and the process thread count, each
    ''' padded to three digits, followed by the working set, the free physical memory in megabytes
    ''' and the processor seconds, all with two decimals; thread 7 of 23 gives "T007:023".
    ''' </summary>
    Private Shared Function getProcInformation(SourcethreadID As Integer)

        Dim sourceProcess = System.Diagnostics.Process.GetCurrentProcess()

        Return String.Format("[T{0}:{1}|M{2}|FM{3}|P{4}]", SourcethreadID.ToString("D3"), sourceProcess.Threads.Count.ToString("D3"), (sourceProcess.WorkingSet64 / 1024 / 1024).ToString("F", System.Globalization.CultureInfo.InvariantCulture), (My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024).ToString("F", System.Globalization.CultureInfo.InvariantCulture), sourceProcess.TotalProcessorTime.TotalSeconds.ToString("F", System.Globalization.CultureInfo.InvariantCulture))

    End Function

    ''' <summary>
    ''' The caller never waits for disk I/O, because the work runs through BeginInvoke; for that
    ''' reason, entries from rapid calls can reach the file out of order, and AT records the time
    ''' the worker ran.
    ''' </summary>
    Shared Sub Write(ByVal message As String, Optional ByVal mode As LogMsgType = LogMsgType.Verbose, Optional ByVal NotifyUser As Boolean = False)

        Try
            Dim writer As New WriteDelegate(Sub(msg As String, threadId As String)
                                                Try
                                                    If mode <= Logger.LogModeSettings.LogMode Then
                                                        Select Case mode
                                                            Case LogMsgType.Error
                                                                ' The branches differ only in TYP; the text comes
                                                                ' from the captured message, and AT uses a 12-hour
                                                                ' clock with AM/PM.
                                                                Logger.WriteToFile("<E AT=""" & Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & Logger.getProcInformation(threadId) & """ TYP=""Error"">" & message & "</E>")
                                                            Case LogMsgType.Exception
                                                                Logger.WriteToFile("<E AT=""" & Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & Logger.getProcInformation(threadId) & """ TYP=""Exception"">" & message & "</E>")
                                                            Case LogMsgType.Warning
                                                                Logger.WriteToFile("<E AT=""" & Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & Logger.getProcInformation(threadId) & """ TYP=""Warning"">" & message & "</E>")
                                                            Case LogMsgType.Info
                                                                Logger.WriteToFile("<E AT=""" & Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & Logger.getProcInformation(threadId) & """ TYP=""Info"">" & message & "</E>")
                                                            Case LogMsgType.Verbose
                                                                Logger.WriteToFile("<E AT=""" & Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & Logger.getProcInformation(threadId) & """ TYP=""Verbose"">" & message & "</E>")
                                                        End Select
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End Sub)
            ' The thread id is read on the calling thread, because reading it inside the delegate
            ' would give a pool thread's id.
            writer.BeginInvoke(message, System.Threading.Thread.CurrentThread.ManagedThreadId, Nothing, Nothing)
            If NotifyUser = True Then
                RaiseEvent NotifyUser(message)
            End If
        Catch
        End Try

    End Sub


    Private Delegate Sub WriteDelegate(ByVal Message As String, ByVal ThreadID As String)


    ''' <summary>
    ''' Any failure, including a failed header or append, is swallowed and the line is lost.
    ''' </summary>
    Private Shared Sub WriteToFile(ByVal Line As String)
        Try
            'Lets make sure the path is there
            If Not My.Computer.FileSystem.DirectoryExists(Logger.LogsDirectory) Then
                My.Computer.FileSystem.CreateDirectory(Logger.LogsDirectory)
            End If

            'lock protects a resource from being modified by more then one thread at the same time
            'It is a fixed object, because LogFileName is replaced at rollover.
            SyncLock (LogFileLock)
                Dim sw As StreamWriter = Nothing
                Try
                    Dim LogFilePath As String = String.Format("{0}\{1}", LogsDirectory, LogFileName)
                    ' A 26,000-byte file gives 25.39 and rolls over, while exactly 25,600 bytes
                    ' gives 25 and does not. A new name made within the same second matches the
                    ' old one, so appending continues in that file.
                    If File.Exists(LogFilePath) AndAlso ((New System.IO.FileInfo(LogFilePath)).Length / 1024 > 25) Then
                        Dim AppFriendlyName As String = ""
                        Common.UserFriendlyName.TryGetValue(Source, AppFriendlyName)
                        LogFileName = AppFriendlyName & "_" & DateTime.Now.ToString("ddMMMyyyy HHmmss") & ".log"
                    End If
                    If LogFileName IsNot Nothing Then
                        ' This is recomputed on every write and, with ".EXE" added, becomes a
                        ' second key into the friendly-name lookup.
                        AssemblyName = System.Reflection.Assembly.GetEntryAssembly.FullName.ToUpper().Split(",").Take(1).ToArray()(0).ToString()


                        Dim AssemblyFriendlyName As String = ""
                        If Not Common.UserFriendlyName.TryGetValue(AssemblyName & ".EXE", AssemblyFriendlyName) Then AssemblyFriendlyName = ""

                        ' When the current name does not begin with the entry assembly's friendly
                        ' name, a new file is started under that name.
                        If Not LogFileName.StartsWith(AssemblyFriendlyName) Then
                            LogFileName = AssemblyFriendlyName & "_" & DateTime.Now.ToString("ddMMMyyyy HHmmss") & ".log"
                        End If
                    End If
                    ' Only new files get the SysInfo header, and it is closed before the entry is
                    ' appended.
                    If Not File.Exists(Logger.LogsDirectory + "\" + LogFileName) Then
                        sw = File.CreateText(Logger.LogsDirectory + "\" + LogFileName)

                        sw.WriteLine("<SysInfo>")
                        sw.WriteLine("======================================= DorviLio Log File =======================================")
                        sw.WriteLine("Application               : " & AssemblyName)
                        sw.WriteLine("HOSTNAME                  : " & Environment.MachineName)
                        sw.WriteLine("USERNAME                  : " & Environment.UserName)
                        sw.WriteLine("DOMAIN                    : " & Environment.UserDomainName)
                        sw.WriteLine("CLR VERSION               : " & Environment.Version.ToString())
                        sw.WriteLine("OS NAME                   : " & My.Computer.Info.OSFullName)
                        sw.WriteLine("OS VERSION                : " & My.Computer.Info.OSVersion)
                        sw.WriteLine("PROCESSOR_ARCHITECTURE    : " & Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE", EnvironmentVariableTarget.Machine))
                        sw.WriteLine("PROCESSOR_IDENTIFIER      : " & Environment.GetEnvironmentVariable("PROCESSOR_IDENTIFIER", EnvironmentVariableTarget.Machine))
                        sw.WriteLine("PROCESSOR COUNT           : " & Environment.ProcessorCount)
                        sw.WriteLine("TOTAL PMEMORY             : " & My.Computer.Info.TotalPhysicalMemory)
                        sw.WriteLine("TOTAL VMEMORY             : " & My.Computer.Info.TotalVirtualMemory)
                        sw.WriteLine("AVAIL PMEMORY             : " & My.Computer.Info.AvailablePhysicalMemory)
                        sw.WriteLine("AVIAL VMEMORY             : " & My.Computer.Info.AvailableVirtualMemory)
                        sw.WriteLine("UI CULTURE                : " & My.Computer.Info.InstalledUICulture.DisplayName)
                        sw.WriteLine("CREATED AT                : " & Now.ToUniversalTime.ToString())
                        sw.WriteLine("=============================================================================================")
                        sw.WriteLine("</SysInfo>")
                        sw.Flush()
                        sw.Close()
                    End If
                    ' The file is reopened for each line, and Finally closes any writer left open
                    ' by a failing step.
                    sw = File.AppendText(LogsDirectory + "\" + LogFileName)
                    sw.WriteLine(Line)
                    sw.Flush()
                    sw.Close()


                Catch ex As Exception
                Finally
                    If sw IsNot Nothing Then
                        sw.Close()
                        sw = Nothing
                    End If

                End Try
            End SyncLock

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Acts only when the current log exceeds 1,073,741,824 bytes (1 GiB): it deletes earlier
    ''' Old_*.log files, ignoring individual failures, and then renames the current file with an
    ''' Old_ prefix and a timestamp. A missing folder is created, and the method returns.
    ''' </summary>
    Shared Sub CleanupLogs()
        'Do cleanup in a try catch block
        'we do NOT want a failure to cleanup
        'due to caught the host app

        Try

            Dim dirinfo As DirectoryInfo = New DirectoryInfo(LogsDirectory)

            If Not dirinfo.Exists Then
                dirinfo.Create()
                Return
            End If

            If dirinfo.Exists Then

                Dim logFileInfo As FileInfo = New FileInfo(LogsDirectory + "\" + LogFileName)

                If logFileInfo.Exists Then
                    If (logFileInfo.Length > 1073741824) Then

                        ' delete all old log files
                        For Each oldFile As FileInfo In dirinfo.GetFiles("Old_*.log")
                            Try
                                oldFile.Delete()
                            Catch ex As Exception

                            End Try

                        Next
                        My.Computer.FileSystem.RenameFile(logFileInfo.FullName, "Old_" & Format(Now, "yyyyMMddHHmmss") & "_" & logFileInfo.Name)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Write defaults to Verbose, so this report appears only when LogMode is Verbose.
            Write("An exception occured while trying to rotate the log file. Message: " & ex.Message & ". | Exception: " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the default folder and the common application data folder but not LogsDirectory, so a
    ''' folder set through Initialize is purged only if it matches one of them. The pattern also
    ''' matches Old_ files.
    ''' </summary>
    Shared Sub Purge()

        Dim directoryPaths As String() = {
            If(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile).Contains(Environment.GetFolderPath(Environment.SpecialFolder.System)), Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)) & "\DorviLio RPA Logs",
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DorviLio RPA Logs"
        }
        Try
            If LogsRetentionDays <= 0 Then LogsRetentionDays = 7
            For Each directoryPath In directoryPaths

                ' With 7 days, a file last written 8.5 days ago is deleted, and one written 6 days
                ' ago is kept.
                If Directory.Exists(directoryPath) Then

                    ' Get the log files in the directory
                    Dim logfiles As String() = Directory.GetFiles(directoryPath, "*.log")

                    ' Iterate the log files with other files in the Logs directory.
                    For Each logfile As String In logfiles

                        ' Calculate the number of days since the current file was last written to.
                        If (DateTime.Now - File.GetLastWriteTime(logfile)).TotalDays > LogsRetentionDays Then

                            ' If it's been LogsRetentionDays, try to delete the file.
                            Try

                                ' A failed deletion is logged at Exception level, and the loop
                                ' continues.
                                File.Delete(logfile)

                            Catch e As Exception
                                ' If there are any errors deleting the file, log the error.
                                ' e.g. file could be in use.
                                Write(e, "Unable to purge application log " & logfile)
                            End Try

                        End If

                    Next

                End If

            Next
        Catch

        End Try
    End Sub

End Class
