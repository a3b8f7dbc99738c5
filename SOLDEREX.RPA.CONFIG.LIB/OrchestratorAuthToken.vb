''' <summary>
''' Maps the server's token response; the JSON names come from the attributes.
''' </summary>
Public Class OrchestratorAuthToken

    ''' <summary>
    ''' The api token received from orchestrator
    ''' </summary>
    ''' <returns>The api token</returns>
    <Newtonsoft.Json.JsonPropertyAttribute("access_token")>
    Public Property AccessToken As String

    ''' <summary>
    ''' Bearer [JWT], attached in header
    ''' </summary>
    ''' <returns>The JWT Type</returns>
    <Newtonsoft.Json.JsonPropertyAttribute("token_type")>
    Public Property TokenType As String

    ''' <summary>
    ''' Token expiry time
    ''' </summary>
    ''' <returns>The number of time in seconds </returns>
    <Newtonsoft.Json.JsonPropertyAttribute("expires_in")>
    Public Property ExpiresIn As Integer

    ''' <summary>
    ''' The refresh token to refresh expired bearer token
    ''' </summary>
    ''' <returns>The refresh token</returns>
    <Newtonsoft.Json.JsonPropertyAttribute("refresh_token")>
    Public Property RefreshToken As String

    ''' <summary>
    ''' This will be populated in case of login failure
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute("error")>
    Public Property [Error] As String

    ''' <summary>
    ''' This will be populated with additional info in case of login failure
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute("error_description")>
    Public Property ErrorDescription As String

    ''' <summary>
    ''' The datetime stamp of token issue
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute("IssuedUtc")>
    Public Property IssuedTimeUtc As String

    ''' <summary>
    ''' A missing or unparseable issue time, or ExpiresIn of zero or less, counts as expired.
    ''' </summary>
    Public Function IsExpired() As Boolean
        Dim issuedUtc As DateTime

        ' The expiry is moved 30 seconds early. Example: issued 10:00:00 with ExpiresIn 3600 is
        ' expired after 10:59:30 UTC. A time with a zone marker is converted to UTC, one without is
        ' taken as UTC.
        If Not String.IsNullOrEmpty(Me.IssuedTimeUtc) And Me.ExpiresIn > 0 AndAlso DateTime.TryParse(Me.IssuedTimeUtc, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, issuedUtc) Then
            'ASSUMING 30 SECONDS AS ROUND TRIP BUFFER
            Return DateTime.Compare(DateTime.UtcNow, issuedUtc.AddSeconds(Me.ExpiresIn - 30)) > 0
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Fields absent from the JSON keep their defaults, so ExpiresIn stays 0 and IsExpired returns
    ''' True.
    ''' </summary>
    Public Shared Function Parse(json As String) As OrchestratorAuthToken
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of OrchestratorAuthToken)(json)
    End Function

    ''' <summary>
    ''' Malformed JSON or a missing error_description throws inside the Try and yields an empty
    ''' string.
    ''' </summary>
    Public Shared Function ParseError(json As String) As String
        Try
            If String.IsNullOrEmpty(json) Then
                Return String.Empty
            Else
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(json)("error_description").ToString
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
End Class
