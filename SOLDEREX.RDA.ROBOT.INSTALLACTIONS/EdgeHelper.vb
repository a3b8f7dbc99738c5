''' <summary>
''' Creates the Edge profile the bot session's browser runs with.
''' </summary>
Public Class EdgeHelper

    ''' <summary>
    ''' Under Edge's user-data folder "edgeuserdatadir" (default Microsoft\Edge\User Data in LocalApplicationData).
    ''' </summary>
    Public Sub CreateProfileForBotSession(params As Dictionary(Of String, String))
        BrowserProfile.CreateForBotSession(params, "Edge", "edgeuserdatadir", "Microsoft\Edge\User Data")
    End Sub

End Class
