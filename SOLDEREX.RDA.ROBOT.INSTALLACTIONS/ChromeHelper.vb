''' <summary>
''' Creates the Chrome profile the bot session's browser runs with.
''' </summary>
Public Class ChromeHelper

    ''' <summary>
    ''' Under Chrome's user-data folder "chromeuserdatadir" (default Google\Chrome\User Data in LocalApplicationData).
    ''' </summary>
    Public Sub CreateProfileForBotSession(params As Dictionary(Of String, String))
        BrowserProfile.CreateForBotSession(params, "Chrome", "chromeuserdatadir", "Google\Chrome\User Data")
    End Sub

End Class
