Imports System.Net
Imports SOLDEREX.RPA.CONFIG.LIB

''' <summary>
''' 007: adds and selects a profile for the instance at the given address, signs in to it (the auth URL, the
''' callback the sign-in page redirects to with its state, the token), then prints the domains and the
''' current user that the instance returns for that token.
''' </summary>
Module ConfigExample
    Sub Run(instanceUrl As String)
        Dim config = GlobalConfiguration.Current
        Dim profile = config.OrchestratorProfiles.FirstOrDefault(Function(p) p.Url = instanceUrl)
        If profile Is Nothing Then
            profile = New OrchestratorProfile With {.ID = Guid.NewGuid().ToString(), .Name = New Uri(instanceUrl).Host, .Url = instanceUrl}
            config.OrchestratorProfiles.Add(profile)
        End If
        config.SelectedOrchestratorProfile = profile
        config.Save()
        ' The sign-in page answers with a redirect to the callback address, which the control's browser hands on.
        Dim request As HttpWebRequest = WebRequest.Create(OrchestratorAPIClient.GetAuthenticalUrl(profile.Url))
        request.AllowAutoRedirect = False
        Dim callback As String
        Using response = request.GetResponse()
            callback = response.Headers("Location")
        End Using
        profile.AuthToken = OrchestratorAPIClient.OnAuthCallback(New Uri(callback))
        Console.WriteLine($"signed in: {profile.AuthToken.TokenType} token, expires in {profile.AuthToken.ExpiresIn} s")
        For Each domain As DomainModel In OrchestratorAPIClient.GetDomains(profile.AuthToken)
            Console.WriteLine($"domain: {domain.Name} ({domain.ID})")
        Next
        Dim user As OrchestratorAPIClient.User = OrchestratorAPIClient.GetCurrentUser()
        Console.WriteLine($"user: {user.UserId} ({user.FirstName} {user.LastName}), roles: {String.Join(", ", user.Roles)}")
    End Sub
End Module
