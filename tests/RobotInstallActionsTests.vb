Imports System.IO
Imports SOLDEREX.RDA.ROBOT.INSTALLACTIONS
Imports Xunit

''' <summary>
''' Tests the robot install actions in two ways: a Commit run through the installer host, which must
''' log its parameters keyed in lowercase and trimmed, and the Chrome and Edge helpers, which create
''' a bot-session profile folder either under the given user-data paths or under each browser's
''' default folder in LocalApplicationData.
''' </summary>
Public Class RobotInstallActionsTests
    <Fact>
    Public Sub CommitLogsTrimmedParametersAndSkipsTheRestWhenChildSessionsFail()
        Dim id = Guid.NewGuid().ToString("N")
        Dim chrome = Path.Combine(Path.GetTempPath(), id)
        ' The value " C:\Bot\<id>\ " must be logged as targetdir:C:\Bot\<id>, so the key is
        ' lowercased and the surrounding spaces and the trailing backslash are removed.
        Dim log = RunInstallerHost(Path.GetTempPath(), Nothing, {Path.Combine(BinDir, "SOLDEREX.RDA.ROBOT.INSTALLACTIONS.dll"),
                                   $"TargetDir= C:\Bot\{id}\ ", "empty=", "chromeuserdatadir=" & chrome}, $">targetdir:C:\Bot\{id}</E>")
        ' A parameter with an empty value is not logged at all.
        Assert.DoesNotContain(">empty:", log)
        ' No Wtsapi32 here: enabling child sessions throws, the browser steps are skipped and the commit still ends well.
        Assert.False(Directory.Exists(chrome))
        ' The host still exited with 0, so the failed step stops the rest of the commit without
        ' failing the process.
        Assert.DoesNotContain("Finished RDA Installer", log)
    End Sub

    <Fact>
    Public Sub BrowserProfilesAreCreatedWhereTheParametersSay()
        Dim root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim params As New Dictionary(Of String, String) From {
            {"chromeuserdatadir", root & "\Chrome"}, {"edgeuserdatadir", root & "\Edge"}, {"botprofilename", "Bot 1"}}
        Call New ChromeHelper().CreateProfileForBotSession(params)
        Call New EdgeHelper().CreateProfileForBotSession(params)
        Assert.True(Directory.Exists(Path.Combine(root, "Chrome", "Bot 1")))
        Assert.True(Directory.Exists(Path.Combine(root, "Edge", "Bot 1")))
    End Sub

    <Fact>
    Public Sub BrowserProfilesDefaultToTheBrowsersUserDataFolders()
        ' With empty parameters each helper falls back to a BotSession folder under the browser's
        ' User Data folder, which means this test writes into the current user's real browser
        ' folders.
        Call New ChromeHelper().CreateProfileForBotSession(New Dictionary(Of String, String))
        Call New EdgeHelper().CreateProfileForBotSession(New Dictionary(Of String, String))
        Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Assert.True(Directory.Exists(Path.Combine(local, "Google", "Chrome", "User Data", "BotSession")))
        Assert.True(Directory.Exists(Path.Combine(local, "Microsoft", "Edge", "User Data", "BotSession")))
    End Sub
End Class
