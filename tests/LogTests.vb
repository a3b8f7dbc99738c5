Imports System.IO
Imports SOLDEREX.COMMON.LOG
Imports Xunit

''' <summary>
''' Exercises the Logger both through a child run of the example program and through direct calls,
''' covering level filtering by the settings file, the single SysInfo header per file, the switch to
''' a new file past 25 KB, nested exception formatting, retention purging and rotation past 1 GB.
''' The tests share Logger.LogsDirectory and its settings file, so each one deletes what it creates
''' there. CleanupRotatesAFileOver1GB moves the static LogsDirectory and LogFileName to a temporary
''' folder and restores both in its Finally block.
''' </summary>
Public Class LogTests
    <Fact>
    Public Sub WritesEntriesByLevelUnderOneHeader()
        ' With no settings file the run falls back to the logger's default level, which the
        ' asserts below show lets Info through but not Verbose.
        File.Delete(Path.Combine(Logger.LogsDirectory, Logger.SettingsFileName))
        Dim text = RunLogExample("log").Text
        ' Splitting on the header tag yields one more piece than there are headers, so a result of
        ' 1 means the whole run wrote exactly one SysInfo block.
        Assert.Equal(1, text.Split({"<SysInfo>"}, StringSplitOptions.None).Length - 1)
        For Each level In {"Error", "Exception", "Warning", "Info"}
            ' For example, with level "Warning" the text must contain TYP="Warning">example entry
            ' at Warning</E>.
            Assert.Contains($"TYP=""{level}"">example entry at {level}</E>", text)
        Next
        Assert.DoesNotContain("TYP=""Verbose""", text)
        Assert.Contains("<Message>outer</Message><StackTrace></StackTrace><Exception ", text)
    End Sub

    <Fact>
    Public Sub LevelFilterFollowsLogSettings()
        Try
            WriteLogSettings("Verbose")
            Assert.Contains("TYP=""Verbose"">example entry at Verbose", RunLogExample("log").Text)
            ' At Warning, Warning entries still appear but Info ones are dropped, so the filter
            ' keeps the chosen level and those above it.
            WriteLogSettings("Warning")
            Dim text = RunLogExample("log").Text
            Assert.Contains("example entry at Warning", text)
            Assert.DoesNotContain("example entry at Info", text)
        Finally
            ' Removing the file even when an assert fails returns later tests to the default
            ' level.
            File.Delete(Path.Combine(Logger.LogsDirectory, Logger.SettingsFileName))
        End Try
    End Sub

    <Fact>
    Public Sub StartsANewFilePast25KB()
        Dim big = Path.Combine(Logger.LogsDirectory, "_big.log")
        ' This is one byte over 25 KB (25601 bytes), just past the size limit.
        File.WriteAllText(big, New String("x"c, 25 * 1024 + 1))
        Dim newFile = RunLogExample("log", "_big.log")
        ' Backslashes are turned into slashes so that GetFileName splits the path the same way on
        ' Mono and on Windows.
        Assert.NotEqual("_big.log", Path.GetFileName(newFile.File.Replace("\", "/")))
        Assert.StartsWith("<SysInfo>", newFile.Text)
        ' This logger leaves the oversized file untouched at its full length, whereas the schemas
        ' logger archives it.
        Assert.Equal(25 * 1024 + 1, New FileInfo(big).Length)
        File.Delete(big)
    End Sub

    <Fact>
    Public Sub FormatsNestedExceptions()
        Dim ex As New InvalidOperationException("outer", New ArgumentException("inner"))
        ' The pattern requires the inner exception to be nested inside the outer element, after
        ' its Message and StackTrace, with nothing before or after the whole.
        Assert.Matches("^<Exception [^>]*><Message>outer</Message><StackTrace></StackTrace><Exception [^>]*><Message>inner</Message><StackTrace></StackTrace></Exception></Exception>$", Logger.FormatException(ex))
        ' In the string form the message of each level is joined to the next by a blank line.
        Assert.Equal("outer" & vbNewLine & vbNewLine & "inner", Logger.FormatExceptionAsString(ex))
        Assert.Equal("", Logger.FormatException(Nothing))
    End Sub

    <Fact>
    Public Sub PurgeDeletesLogsOlderThanRetention()
        Dim old = Path.Combine(Logger.LogsDirectory, "purge_old.log"), recent = Path.Combine(Logger.LogsDirectory, "purge_recent.log")
        File.WriteAllText(old, "old")
        File.SetLastWriteTime(old, DateTime.Now.AddDays(-8))
        File.WriteAllText(recent, "recent")
        File.SetLastWriteTime(recent, DateTime.Now.AddDays(-6))
        ' A retention of 0 is expected to come back as 7 after Purge, so the files aged 8 and 6
        ' days fall on either side of that cutoff.
        Logger.LogsRetentionDays = 0
        Logger.Purge()
        Assert.False(File.Exists(old))
        Assert.True(File.Exists(recent))
        Assert.Equal(7, Logger.LogsRetentionDays)
        File.Delete(recent)
    End Sub

    <Fact>
    Public Sub CleanupRotatesAFileOver1GB()
        Dim saved = (Logger.LogsDirectory, Logger.LogFileName)
        Logger.LogsDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Try
            File.WriteAllText(Path.Combine(Logger.LogsDirectory, "Old_1_previous.log"), "")
            Logger.LogFileName = "current.log"
            Using f = File.Create(Path.Combine(Logger.LogsDirectory, "current.log"))
                ' 1073741825 is 1 GB (1073741824 bytes) plus one, which sets the size without the
                ' test writing any data.
                f.SetLength(1073741825)
            End Using
            Logger.CleanupLogs()
            Dim names = Directory.GetFiles(Logger.LogsDirectory).Select(Function(f) Path.GetFileName(f)).ToArray()
            ' Only one file may remain: the earlier Old_ file is gone and current.log has been
            ' renamed to Old_, a 14-digit stamp and its old name.
            Assert.Single(names)
            Assert.Matches("^Old_\d{14}_current\.log$", names(0))
        Finally
            Directory.Delete(Logger.LogsDirectory, True)
            Logger.LogsDirectory = saved.Item1
            Logger.LogFileName = saved.Item2
        End Try
    End Sub
End Class
