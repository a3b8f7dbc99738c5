Imports System.IO
Imports SOLDEREX.COMMON.LOG

''' <summary>
''' Creates the Chrome profile the bot session's browser runs with.
''' </summary>
Public Class ChromeHelper

    ''' <summary>
    ''' Makes the profile folder "botprofilename" (default BotSession) under Chrome's user-data
    ''' folder "chromeuserdatadir" (default Google\Chrome\User Data in LocalApplicationData).
    ''' Parameter names are lower case, as the installer's context gives them.
    ''' </summary>
    Public Sub CreateProfileForBotSession(params As Dictionary(Of String, String))
        Dim userDataDir As String = Nothing, profileName As String = Nothing
        If Not params.TryGetValue("chromeuserdatadir", userDataDir) Then userDataDir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data"
        If Not params.TryGetValue("botprofilename", profileName) Then profileName = "BotSession"
        Directory.CreateDirectory(userDataDir & "\" & profileName)
        Logger.Write("Created Chrome profile for bot session: " & userDataDir & "\" & profileName)
    End Sub

End Class
