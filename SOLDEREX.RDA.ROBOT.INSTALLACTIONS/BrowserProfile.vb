Imports System.IO
Imports SOLDEREX.COMMON.LOG

''' <summary>
''' The browser profile the bot session runs with, made by ChromeHelper and EdgeHelper.
''' </summary>
Module BrowserProfile

    ''' <summary>
    ''' Makes the profile folder "botprofilename" (default BotSession) under the browser's user-data
    ''' folder, the parameter userDataDirKey (default defaultUserDataDir in LocalApplicationData).
    ''' Parameter names are lower case, as the installer's context gives them.
    ''' </summary>
    Sub CreateForBotSession(params As Dictionary(Of String, String), browser As String, userDataDirKey As String, defaultUserDataDir As String)
        Dim userDataDir As String = Nothing, profileName As String = Nothing
        If Not params.TryGetValue(userDataDirKey, userDataDir) Then userDataDir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & defaultUserDataDir
        If Not params.TryGetValue("botprofilename", profileName) Then profileName = "BotSession"
        Directory.CreateDirectory(userDataDir & "\" & profileName)
        Logger.Write("Created " & browser & " profile for bot session: " & userDataDir & "\" & profileName)
    End Sub

End Module
