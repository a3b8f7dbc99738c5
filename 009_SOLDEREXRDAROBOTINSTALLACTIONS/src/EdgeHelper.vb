Imports System.IO
Imports SOLDEREX.COMMON.LOG

''' <summary>
''' Creates the Edge profile the bot session's browser runs with.
''' </summary>
Public Class EdgeHelper

    ''' <summary>
    ''' Makes the profile folder "botprofilename" (default BotSession) under Edge's user-data
    ''' folder "edgeuserdatadir" (default Microsoft\Edge\User Data in LocalApplicationData).
    ''' Parameter names are lower case, as the installer's context gives them.
    ''' </summary>
    Public Sub CreateProfileForBotSession(params As Dictionary(Of String, String))
        Dim userDataDir As String = Nothing, profileName As String = Nothing
        If Not params.TryGetValue("edgeuserdatadir", userDataDir) Then userDataDir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Microsoft\Edge\User Data"
        If Not params.TryGetValue("botprofilename", profileName) Then profileName = "BotSession"
        Directory.CreateDirectory(userDataDir & "\" & profileName)
        Logger.Write("Created Edge profile for bot session: " & userDataDir & "\" & profileName)
    End Sub

End Class
