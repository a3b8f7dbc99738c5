' Writes leveled log entries as XML-like elements to a timestamped file under a per-machine or
' per-user logs folder, with the level threshold kept in an XML settings file. Callers go through
' Write, which hands each entry to a background delegate that filters it by the configured LogMode
' and passes it to WriteToFile. WriteToFile serialises file access, rolls the file into a zip
' archive once it passes 25 KB, and starts each new file with a system-information header. The
' shared constructor prepares the folder, the first file name and the settings file, then runs
' CleanupLogs. All Logger state is shared, and LogFileName is read and replaced by both the
' constructor and WriteToFile.
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' A new instance carries LogMode Info, which is what LogModeSettings writes out when no readable
''' settings file exists.
''' </summary>
Public Class LogSettings
    Private _LogMode As LogMsgType = LogMsgType.Info
    <XmlElement("LogMode")>
    Public Property LogMode As LogMsgType
        Get
            Return _LogMode
        End Get
        Set(value As LogMsgType)
            _LogMode = value
        End Set
    End Property

End Class


Public Class Logger

    ''' <summary>
    ''' Raised synchronously on the caller's thread by Write when its NotifyUser argument is True,
    ''' whatever the level filter later decides.
    ''' </summary>
    Public Shared Event NotifyUser(Msg As String)
    Private Delegate Sub WriteDelegate(Message As String, ThreadID As String)
    ''' <summary>
    ''' Uses the common application-data folder when the user profile path contains the system
    ''' folder path, as for an account whose profile lies under the system directory, and the user
    ''' profile otherwise.
    ''' </summary>
    Public Shared Property LogsDirectory As String = If(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile).Contains(Environment.GetFolderPath(Environment.SpecialFolder.System)), Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)) + "\DorviLio RPA Logs"
    ''' <summary>
    ''' Only a starting value; the shared constructor and WriteToFile replace it with a
    ''' friendly-name-plus-timestamp name.
    ''' </summary>
    Public Shared Property LogFileName As String = "DorviLioRPA.log"
    Public Shared Property SettingsFileName As String = "LOGSETTINGS.xml"
    ''' <summary>
    ''' Upper-cased file name of the process's main module, used as the key into
    ''' Common.UserFriendlyName when the constructor and a rollover name the log file.
    ''' </summary>
    Private Shared Property Source As String = Process.GetCurrentProcess.MainModule.ModuleName.ToUpper
    Public Shared isVerbose As Boolean = False

    ''' <summary>
    ''' Shared field initializers run before this body, so LogsDirectory and Source are already set
    ''' when the folder is created and the file name built.
    ''' </summary>
    Shared Sub New()
        If Not My.Computer.FileSystem.DirectoryExists(LogsDirectory) Then
            My.Computer.FileSystem.CreateDirectory(LogsDirectory)
        End If
        Dim AppFriendlyName As String = ""
        Common.UserFriendlyName.TryGetValue(Source, AppFriendlyName)
        ' The stamp is day, abbreviated month and year, then hours, minutes and seconds on a
        ' 24-hour clock, so a generated name changes at most once per second.
        LogFileName = AppFriendlyName & "_" & DateTime.Now.ToString("ddMMMyyyy HHmmss") & ".log"
        ' The setter writes a default settings file only when none exists; when one exists, the
        ' getter loads it lazily on first use instead.
        If Not File.Exists(LogsDirectory & "\" & SettingsFileName) Then
            LogModeSettings = New LogSettings
        End If
        ' Runs after LogFileName has its fresh name, so CleanupLogs checks the size of that newly
        ' named file.
        CleanupLogs()
    End Sub

    ''' <summary>
    ''' Logs at Exception level; the optional message is placed directly before the serialised
    ''' exception text with no separator.
    ''' </summary>
    Public Shared Sub Write(exception As Exception, Optional Message As String = "", Optional NotifyUser As Boolean = False)
        Write(Message & FormatException(exception), LogMsgType.Exception, NotifyUser)
    End Sub

    ''' <summary>
    ''' Returns nested Exception elements, one per exception in the InnerException chain; recursion
    ''' ends when the inner exception is Nothing, which yields an empty string, and any failure
    ''' inside also yields an empty string.
    ''' </summary>
    Private Shared Function FormatException(ex As Exception) As String
        Try
            If ex IsNot Nothing Then
                Dim stackTrace = New StackTrace(ex, True)
                Dim methodName = ""
                Dim fileName = ""
                Dim lineNumber = ""
                If (stackTrace IsNot Nothing) Then
                    ' The last frame of an exception's trace is the outermost method it passed
                    ' through, so Position, methodName and fileName describe that frame rather
                    ' than the throw site; each lookup goes through [Try].Get so a failing one
                    ' leaves an empty attribute instead of aborting.
                    Dim stackFrame = CType([Try].Get(Function() stackTrace.GetFrame(stackTrace.FrameCount - 1)), StackFrame)
                    If (stackFrame IsNot Nothing) Then
                        fileName = CStr([Try].Get(Function() stackFrame.GetFileName))
                        methodName = CStr([Try].Get(Function() stackFrame.GetMethod.Name))
                        ' Position is line and column joined by a comma; without debug symbols
                        ' both are typically 0, giving '0,0'.
                        lineNumber = CStr([Try].Get(Function() stackFrame.GetFileLineNumber & "," & stackFrame.GetFileColumnNumber))
                    End If
                End If

                Return $"<Exception Position='{lineNumber}' methodName='{methodName}' fileName='{fileName}'><Message>{ex.Message}</Message><StackTrace>{ex.StackTrace}</StackTrace>{FormatException(ex.InnerException)}</Exception>"
            End If
        Catch ex1 As Exception

        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Builds the SYS attribute: caller thread id and process thread count padded to three digits,
    ''' working set and free physical memory in megabytes, and total CPU seconds, each with two
    ''' decimals in invariant culture; a 52,428,800-byte working set shows as M50.00.
    ''' </summary>
    Private Shared Function getProcInformation(ByVal SourcethreadID As Integer)
        Dim sourceProcess As Process = Process.GetCurrentProcess()
        Return String.Format("[T{0}:{1}|M{2}|FM{3}|P{4}]", SourcethreadID.ToString("D3"), sourceProcess.Threads.Count.ToString("D3"), ((sourceProcess.WorkingSet64 / 1024.0) / 1024.0).ToString("F", System.Globalization.CultureInfo.InvariantCulture), ((My.Computer.Info.AvailablePhysicalMemory / 1024.0) / 1024.0).ToString("F", System.Globalization.CultureInfo.InvariantCulture), sourceProcess.TotalProcessorTime.TotalSeconds.ToString("F", System.Globalization.CultureInfo.InvariantCulture))
    End Function


    ''' <summary>
    ''' The level filter and file write run later on a thread-pool thread via BeginInvoke, so Write
    ''' returns before the entry is on disk and entries from different threads may land out of call
    ''' order.
    ''' </summary>
    Public Shared Sub Write(message As String, Optional mode As LogMsgType = LogMsgType.Verbose, Optional NotifyUser As Boolean = False)

        Try

            Dim LogEntry As New WriteDelegate(Sub(msg As String, threadId As String)
                                                  Try
                                                      ' An entry is kept only when its level value is at
                                                      ' or below the configured LogMode; reading
                                                      ' LogModeSettings here may trigger the lazy load of
                                                      ' the settings file on this background thread.
                                                      If mode <= LogModeSettings.LogMode Then
                                                          Select Case mode
                                                              Case LogMsgType.Error
                                                                  ' The AT timestamp is taken when the delegate runs,
                                                                  ' not when Write was called, and uses a 12-hour
                                                                  ' clock with an AM/PM marker.
                                                                  WriteToFile("<E AT=""" & DateAndTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & getProcInformation(threadId) & """ TYP=""Error"">" & message & "</E>")
                                                              Case LogMsgType.Exception
                                                                  WriteToFile("<E AT=""" & DateAndTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & getProcInformation(threadId) & """ TYP=""Exception"">" & message & "</E>")
                                                              Case LogMsgType.Warning
                                                                  WriteToFile("<E AT=""" & DateAndTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & getProcInformation(threadId) & """ TYP=""Warning"">" & message & "</E>")
                                                              Case LogMsgType.Info
                                                                  WriteToFile("<E AT=""" & DateAndTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & getProcInformation(threadId) & """ TYP=""Info"">" & message & "</E>")
                                                              Case LogMsgType.Verbose
                                                                  WriteToFile("<E AT=""" & DateAndTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt") & """ SYS=""" & getProcInformation(threadId) & """ TYP=""Verbose"">" & message & "</E>")
                                                          End Select
                                                      End If
                                                  Catch ex As Exception
                                                  End Try
                                              End Sub)
            ' The thread id is captured here on the calling thread, so SYS reports the caller's
            ' thread rather than the pool thread doing the write.
            LogEntry.BeginInvoke(message, Threading.Thread.CurrentThread.ManagedThreadId, Nothing, Nothing)

            If NotifyUser Then
                RaiseEvent NotifyUser(message)
            End If

        Catch ex As Exception
        End Try
    End Sub
    ' One fixed lock object, because LogFileName changes at rollover while a write holds the lock.
    Private Shared ReadOnly WriteLock As New Object
    ''' <summary>
    ''' Every call, header and entry alike, runs under WriteLock, so only one thread at a time
    ''' checks size, renames or appends; any failure is swallowed and the entry is lost.
    ''' </summary>
    Private Shared Sub WriteToFile(Line As String)
        Try
            SyncLock WriteLock
                Dim objWriter As StreamWriter = Nothing
                Try
                    Dim LogFilePath As String = String.Format("{0}\{1}", LogsDirectory, LogFileName)
                    If System.IO.File.Exists(LogFilePath) Then
                        Dim logFileInfo As New System.IO.FileInfo(LogFilePath)
                        ' Rollover threshold is 25 KB: a 26,000-byte file gives 25.39 and is
                        ' rolled, while a 25,600-byte file gives exactly 25 and is kept.
                        If logFileInfo.Length / 1024 > 25.0 Then
                            Dim AppFriendlyName As String = ""
                            Common.UserFriendlyName.TryGetValue(Source, AppFriendlyName)
                            ' The new name is set before archiving, so this entry goes into a
                            ' fresh file that gets its own header below.
                            LogFileName = AppFriendlyName & "_" & DateTime.Now.ToString("ddMMMyyyy HHmmss") & ".log"
                            Dim strArchivePath As String = String.Format("{0}\{1}", LogsDirectory, "ERR_ARCHIVE.zip")
                            Using zip As New Zip.ZipFile(strArchivePath)
                                ' The old file is added to ERR_ARCHIVE.zip in the logs folder and
                                ' deleted only after the archive has been saved.
                                zip.AddFile(logFileInfo.FullName, "")
                                zip.Save()
                                logFileInfo.Delete()
                            End Using
                        End If
                    End If
                    If Not LogFileName Is Nothing Then
                        ' Takes the entry assembly's simple name, the part before the first comma
                        ' of its upper-cased full name, and adds .EXE to look up a friendly name.
                        Dim Appname As String = Reflection.Assembly.GetEntryAssembly.FullName.ToUpper.Split(CChar(",")).Take(1).ToArray(0).ToString
                        Dim AppFriendlyName As String = ""
                        If Not Common.UserFriendlyName.TryGetValue(Appname & ".EXE", AppFriendlyName) Then AppFriendlyName = ""
                        ' When no friendly name is found, AppFriendlyName is empty, StartsWith of
                        ' an empty string is True and the name stays; otherwise a name not
                        ' starting with the entry assembly's friendly name is replaced by a new
                        ' timestamped one.
                        If Not LogFileName.StartsWith(AppFriendlyName) Then
                            LogFileName = AppFriendlyName & "_" & DateTime.Now.ToString("ddMMMyyyy HHmmss") & ".log"
                        End If
                    End If
                    ' A new file, whether from startup, rollover or a renamed entry assembly,
                    ' first gets a SysInfo header block and is closed before the entry is
                    ' appended.
                    If Not File.Exists(LogsDirectory & "\" & LogFileName) Then
                        'The file does not yet exist. Create and write the first line
                        objWriter = File.CreateText(LogsDirectory & "\" & LogFileName)
                        objWriter.WriteLine("<SysInfo>")
                        objWriter.WriteLine("======================================= DorviLio Log File =======================================")
                        objWriter.WriteLine("Application Name          : " & Reflection.Assembly.GetEntryAssembly().FullName)
                        objWriter.WriteLine("HOSTNAME                  : " & Environment.MachineName)
                        objWriter.WriteLine("USERNAME                  : " & Environment.UserName)
                        objWriter.WriteLine("DOMAIN                    : " & Environment.UserDomainName)
                        objWriter.WriteLine("CLR VERSION               : " & Environment.Version.ToString)
                        objWriter.WriteLine("OS NAME                   : " & My.Computer.Info.OSFullName())
                        objWriter.WriteLine("OS VERSION                : " & My.Computer.Info.OSVersion())
                        objWriter.WriteLine("PROCESSOR_ARCHITECTURE    : " & Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE", EnvironmentVariableTarget.Machine))
                        objWriter.WriteLine("PROCESSOR_IDENTIFIER      : " & Environment.GetEnvironmentVariable("PROCESSOR_IDENTIFIER", EnvironmentVariableTarget.Machine))
                        objWriter.WriteLine("PROCESSOR COUNT           : " & Environment.ProcessorCount)
                        objWriter.WriteLine("TOTAL PMEMORY             : " & My.Computer.Info.TotalPhysicalMemory())
                        objWriter.WriteLine("TOTAL VMEMORY             : " & My.Computer.Info.TotalVirtualMemory)
                        objWriter.WriteLine("AVAIL PMEMORY             : " & My.Computer.Info.AvailablePhysicalMemory)
                        objWriter.WriteLine("AVIAL VMEMORY             : " & My.Computer.Info.AvailableVirtualMemory)
                        objWriter.WriteLine("UI CULTURE                : " & My.Computer.Info.InstalledUICulture.DisplayName)
                        objWriter.WriteLine("CREATED AT                : " & DateAndTime.Now().ToUniversalTime.ToString)
                        objWriter.WriteLine("=============================================================================================")
                        objWriter.WriteLine("</SysInfo>")
                        objWriter.Flush()
                        objWriter.Close()
                    End If

                    'Write the current entry
                    objWriter = File.AppendText(LogsDirectory & "\" & LogFileName)
                    objWriter.WriteLine(Line)
                    objWriter.Flush()
                    objWriter.Close()
                Catch ex As Exception
                Finally
                    ' Releases a writer left open when a write throws; on the normal path it is
                    ' already closed, and closing a StreamWriter again has no effect.
                    If Not objWriter Is Nothing Then
                        objWriter.Close()
                        objWriter = Nothing
                    End If
                End Try
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Rotates the current log only when it exceeds 1,073,741,824 bytes (1 GiB): all Old_*.log
    ''' files are deleted first, then the current file is renamed with an Old_ and timestamp prefix.
    ''' </summary>
    Public Shared Sub CleanupLogs()
        Try
            ''Start with archived logs
            Dim di As New DirectoryInfo(LogsDirectory)
            If Not di.Exists Then
                di.Create()
            End If
            di = New DirectoryInfo(LogsDirectory)
            If di.Exists Then
                Dim logFileInfo As New FileInfo(LogsDirectory & "\" & LogFileName)
                If logFileInfo.Exists Then
                    If logFileInfo.Length > 1073741824 Then
                        For Each oldFile As FileInfo In di.GetFiles("Old_*.log")
                            Try
                                ' A file that cannot be deleted is skipped so the rename still
                                ' happens.
                                oldFile.Delete()
                            Catch
                            End Try
                        Next
                        'Now rotate the current log file
                        My.Computer.FileSystem.RenameFile(logFileInfo.FullName, "Old_" & Format(Now, "yyyyMMddHHmmss") & "_" & logFileInfo.Name)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Reported through Write with its default Verbose level, so it is recorded only if
            ' LogMode lets that level through.
            Logger.Write("An exception occured while trying to rotate the log file. Message: " & ex.Message & ". | Exception: " & ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Cache for the settings; once set, the file is not read again, so later edits to it take
    ''' effect only in a new process.
    ''' </summary>
    Private Shared _LogSettings As LogSettings
    Public Shared Property LogModeSettings As LogSettings
        Get
            If _LogSettings Is Nothing Then
                Try
                    ' A failed load is swallowed; if nothing was loaded, a default LogSettings is
                    ' created and written to the settings path.
                    _LogSettings = CType(Common.XMLFileToObject(LogsDirectory + "\" + SettingsFileName, GetType(LogSettings)), LogSettings)
                Catch ex As Exception

                End Try
                If _LogSettings Is Nothing Then
                    _LogSettings = New LogSettings
                    Common.ObjectToXMLFile(_LogSettings, GetType(LogSettings), LogsDirectory + "\" + SettingsFileName)
                End If
            End If
            Return _LogSettings
        End Get
        Set(value As LogSettings)
            _LogSettings = value
            ' An existing settings file is not overwritten, so an assigned value lasts only for
            ' this process unless the file was missing.
            If Not System.IO.File.Exists(LogsDirectory & "\" & SettingsFileName) Then
                Common.ObjectToXMLFile(_LogSettings, GetType(LogSettings), LogsDirectory + "\" + SettingsFileName)
            End If
        End Set
    End Property

End Class
