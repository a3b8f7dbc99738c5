' Signs the desktop client in to an instance with the OAuth authorization-code flow and PKCE, then
' keeps that token refreshed and later revokes it. It also reads and writes the instance's
' packaging data through GraphQL: domains, packages, versions, processes, robots, the current user
' and the code-signing settings. GetAuthenticalUrl must run first, because it fills the shared
' state, codeVerifier, BaseURL and UseExternalBrowser fields that OnAuthCallback, GetAccessTokens
' and GetDomains read later. Every GraphQL call goes through SendHttpPostRequest, which picks the
' endpoint and the Authorization header from the current authentication mode. Most query methods
' return Object, which is either a GraphQLErrorModel collection built by GetGraphQLResponseErrors
' or the parsed data, so callers must check the type of the result.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports SOLDEREX.RPA.LIB.SCHEMAS

''' <summary>
''' All members are Shared, so there is one sign-in in progress per process. A second
''' GetAuthenticalUrl call replaces state and codeVerifier, and after that only the callback for the
''' newest sign-in URL passes the state check.
''' </summary>
Public Class OrchestratorAPIClient
    ''' <summary>
    ''' Appended to an instance URL to form the GraphQL endpoint, both in GraphQLAPIUri and when
    ''' GetDomains builds its URL from BaseURL.
    ''' </summary>
    Public Const GraphQLAPIRelativeUri = "/api/now/graphql"
    ''' <summary>
    ''' Used, together with IgnoreCertificateExpiryKey, as a dictionary key in
    ''' GetCodeSigningSettings. Callers read the returned dictionary by these constants.
    ''' </summary>
    Public Const CodeSigningRequiredKey = "CodeSigningRequired"
    Public Const IgnoreCertificateExpiryKey = "IgnoreCertificateExpiry"

    Public Const SNAdminRole As String = "sn_rpa_fdn.rpa_admin"
    Public Const SNDeveloperRole As String = "sn_rpa_fdn.rpa_developer"

    ''' <summary>
    ''' GetRPAHubAgentAuthID picks one of these two client ids by process. The same id must be sent
    ''' in both the authorization URL and the token requests.
    ''' </summary>
    Private Const RDAAgentID = "YOUR_RDA_CLIENT_ID"
    Private Const StudioAgentID = "YOUR_STUDIO_CLIENT_ID"
    ''' <summary>
    ''' Compared with the upper-cased executable name of the running process, so this value must
    ''' stay in upper case or it will never match.
    ''' </summary>
    Private Const RDAProcessName As String = "SOLDEREX.RDA.ROBOT.EXE"

    ''' <summary>
    ''' GetRPAHubRedirectURL chooses one of these three redirect URIs. OnAuthCallback accepts only
    ''' URIs that start with the current choice, and the token exchange must send the same value
    ''' that the authorization URL sent.
    ''' </summary>
    Public Const RedirectUrl = "snrpa://callback"
    Public Const RedirectRDAUrl = "snrda://callback"
    Public Const RedirectInBuiltBrowserUrl = "apprpa://callback"

    ''' <summary>
    ''' Random value written by GetAuthenticalUrl and compared with the state query parameter in
    ''' OnAuthCallback. A callback from any earlier sign-in URL therefore fails.
    ''' </summary>
    Private Shared state As String = String.Empty
    ''' <summary>
    ''' PKCE secret written by GetAuthenticalUrl. Only its SHA-256 hash leaves in the authorization
    ''' URL, and the raw value is sent later by GetAccessTokens.
    ''' </summary>
    Private Shared codeVerifier As String = String.Empty
    ''' <summary>
    ''' Instance URL of the sign-in in progress, set by GetAuthenticalUrl. GetAccessTokens and
    ''' GetDomains use it in place of the selected profile, so they work before any profile holds a
    ''' token. It is empty until the first sign-in starts.
    ''' </summary>
    Public Shared BaseURL As String = String.Empty
    ''' <summary>
    ''' Set by GetAuthenticalUrl and read by GetRPAHubRedirectURL. This makes the token exchange and
    ''' the callback check use the same redirect URI that the authorization URL used.
    ''' </summary>
    Private Shared UseExternalBrowser As Boolean = False

    ''' <summary>
    ''' Gives SendHttpPostRequest its endpoint whenever no explicit URL is passed. For an instance
    ''' URL U the result is U plus /api/now/graphql.
    ''' </summary>
    Private Shared Function GraphQLAPIUri() As String
        ' In OAuth mode, which sends a bearer token, the instance URL comes from the selected
        ' profile. The other modes keep it on Orchestrator.Current.
        If Orchestrator.Current.AuthenticationMode = AuthenticationModes.OAuth Then
            If GlobalConfiguration.Current IsNot Nothing _
                    AndAlso GlobalConfiguration.Current.SelectedOrchestratorProfile IsNot Nothing _
                    AndAlso Not String.IsNullOrEmpty(GlobalConfiguration.Current.SelectedOrchestratorProfile.Url) Then
                Return GlobalConfiguration.Current.SelectedOrchestratorProfile.Url & GraphQLAPIRelativeUri
            End If
        Else
            If Not String.IsNullOrEmpty(Orchestrator.Current.URL) Then
                Return Orchestrator.Current.URL & GraphQLAPIRelativeUri
            End If
        End If

        ' Reached when OAuth mode has no selected profile or no profile URL, or when the other
        ' modes have an empty URL. The request fails before anything is sent.
        Throw New Exception("ServiceNow instance url is empty.")
    End Function
    ''' <summary>
    ''' Second step of the PKCE sign-in: trades the authorization code from OnAuthCallback for
    ''' tokens. The endpoint comes from BaseURL and the verifier from codeVerifier, so
    ''' GetAuthenticalUrl must have run in this process. The raw JSON body is returned even when it
    ''' is an error reply, and an empty string is returned only when no response came back at all.
    ''' </summary>
    Public Shared Function GetAccessTokens(ByVal code As String) As String

        Dim url As String = String.Format("{0}/oauth_token.do", BaseURL)

        ' The values are inserted without escaping. The verifier is base64url text, which needs no
        ' escaping, and the redirect URI comes from GetRPAHubRedirectURL, so it matches the one
        ' sent in the authorization URL.
        Dim requestBody As String = String.Format("grant_type=authorization_code&code={0}&client_id={1}&redirect_uri={2}&code_verifier={3}",
            code, GetRPAHubAgentAuthID(), GetRPAHubRedirectURL(), codeVerifier)

        Dim httpWebRequest As HttpWebRequest = WebRequest.Create(url)
        httpWebRequest.Method = "POST"
        httpWebRequest.Accept = "application/json"
        httpWebRequest.ContentType = "application/x-www-form-urlencoded"
        httpWebRequest.ContentLength = requestBody.Length

        Using requestStream As Stream = httpWebRequest.GetRequestStream()
            Dim sw As New StreamWriter(requestStream)
            sw.Write(requestBody)
            sw.Close()
        End Using

        Dim response As HttpWebResponse = Nothing
        ' A non-success status surfaces as a WebException that still carries the server's reply,
        ' which is read below so the caller can see the error JSON. A failure with no reply leaves
        ' response as Nothing.
        Try
            response = httpWebRequest.GetResponse()
        Catch exWeb As WebException
            response = exWeb.Response
        End Try
        If response IsNot Nothing Then
            Using responseStream As Stream = response.GetResponseStream()
                Dim sr As New StreamReader(responseStream)
                Dim result = sr.ReadToEnd()
                sr.Close()
                Return result
            End Using
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Replaces the selected profile's expired token using its refresh token, then copies the new
    ''' token, the URL, the process type and the domain into Orchestrator.Current. A reply that is
    ''' empty, has no access token or carries an error clears the profile's tokens where noted and
    ''' throws, so the user must reconnect. When no response comes back at all, the sub returns
    ''' without changing anything.
    ''' </summary>
    Public Shared Sub RefreshAuthToken()

        ' Captured before the request is sent, so the lifetime stored with the new token is
        ' counted from a moment no later than when the server issued it.
        Dim issuedAt As DateTime = DateTime.UtcNow

        ' The body is built from the selected profile's refresh token, so a selected profile with
        ' a token must exist. GetAccessToken calls this only in that case.
        Dim requestBody As String = "&refresh_token=" & GlobalConfiguration.Current.SelectedOrchestratorProfile.AuthToken.RefreshToken &
        "&grant_type=refresh_token" &
        "&client_id=" & GetRPAHubAgentAuthID()

        Dim httpWebRequest As HttpWebRequest = WebRequest.Create(
            String.Format("{0}/oauth_token.do", GlobalConfiguration.CurrentOrchestratorUrl))
        httpWebRequest.Method = "POST"
        httpWebRequest.ContentType = "application/x-www-form-urlencoded"
        httpWebRequest.ContentLength = requestBody.Length

        Using requestStream As Stream = httpWebRequest.GetRequestStream()
            Dim sw As New StreamWriter(requestStream)
            sw.Write(requestBody)
            sw.Close()
        End Using

        Dim response As HttpWebResponse = Nothing
        Try
            response = httpWebRequest.GetResponse()
        Catch exWeb As WebException
            response = exWeb.Response
        End Try
        If response IsNot Nothing Then
            Using responseStream As Stream = response.GetResponseStream()
                Dim sr As New StreamReader(responseStream)
                Dim result = sr.ReadToEnd()
                sr.Close()
                If String.IsNullOrEmpty(result) Then
                    Throw New Exception("Response was empty, Failed to obtain an access token.")
                End If
                ' The three checks below run in order. An error reply with no access_token is
                ' caught by the empty-token check, so it throws the session-expired message, not
                ' the server's error text.
                Dim authToken As OrchestratorAuthToken = JsonConvert.DeserializeObject(Of OrchestratorAuthToken)(result)

                If authToken Is Nothing Then
                    ConnectionManagerViewModel.ClearAuthTokens(GlobalConfiguration.Current.SelectedOrchestratorProfile)
                    Throw New Exception("Selected ServiceNow Instance session has expired, please re-connect to the ServiceNow Instance.")
                End If

                If String.IsNullOrEmpty(authToken.AccessToken) Then
                    ConnectionManagerViewModel.ClearAuthTokens(GlobalConfiguration.Current.SelectedOrchestratorProfile)
                    Throw New Exception("Selected ServiceNow Instance session has expired, please re-connect to the ServiceNow Instance.")
                End If

                If Not String.IsNullOrEmpty(authToken.Error) Then
                    ConnectionManagerViewModel.ClearAuthTokens(GlobalConfiguration.Current.SelectedOrchestratorProfile)
                    Throw New Exception(authToken.Error & " " & authToken.ErrorDescription)
                End If

                If Not String.IsNullOrEmpty(authToken.AccessToken) AndAlso
                    String.IsNullOrEmpty(authToken.Error) Then
                    ' Stamped with the time taken before the request, for later expiry checks on
                    ' this token.
                    authToken.IssuedTimeUtc = issuedAt

                    GlobalConfiguration.Current.SelectedOrchestratorProfile.AuthToken = authToken

                    ' The enum's zero value stays in place if the stored project type text does
                    ' not parse.
                    Dim projectType As Orchestrator.ProjectTypes = Nothing
                    [Enum].TryParse(ProjectTypeInfo._projectType, projectType)

                    ' The same token is mirrored into Orchestrator.Current in its snake_case
                    ' shape. Basic-mode requests and RevokeAuthenticationTokens read this copy,
                    ' not the profile's copy.
                    Orchestrator.Current.AuthToken = New OrchAuthToken() With {
                                .access_token = authToken.AccessToken,
                                .expires_in = authToken.ExpiresIn,
                                .error = authToken.Error,
                                .error_description = authToken.ErrorDescription,
                                .IssuedUtc = authToken.IssuedTimeUtc,
                                .refresh_token = authToken.RefreshToken,
                                .token_type = authToken.TokenType
                            }
                    Orchestrator.Current.URL = GlobalConfiguration.CurrentOrchestratorUrl
                    Orchestrator.Current.ProcessType = projectType
                    ' Stores the selected domain's ID, or an empty string when none is selected,
                    ' taken from GetSelectedDomain.
                    Orchestrator.Current.DomainID = GetSelectedDomain()

                End If

            End Using
        End If
    End Sub
    ''' <summary>
    ''' Supplies the bearer token for OAuth requests in SendHttpPostRequest. When no token is
    ''' passed, a selected profile must exist, because its AuthToken is read without a null check.
    ''' </summary>
    Public Shared Function GetAccessToken(Optional _selectedAuthToken As OrchestratorAuthToken = Nothing) As String
        Dim authToken As OrchestratorAuthToken = If(_selectedAuthToken IsNot Nothing, _selectedAuthToken, GlobalConfiguration.Current.SelectedOrchestratorProfile.AuthToken)
        ' Only the selected profile's token is refreshed, and the value returned then comes from
        ' the selected profile, which RefreshAuthToken has just replaced. A passed token of a profile
        ' that is not selected, such as one signing in, is sent as it is.
        If authToken IsNot Nothing AndAlso authToken.IsExpired() AndAlso authToken Is GlobalConfiguration.Current.SelectedOrchestratorProfile?.AuthToken Then
            OrchestratorAPIClient.RefreshAuthToken()
            authToken = GlobalConfiguration.Current.SelectedOrchestratorProfile.AuthToken
        End If
        If authToken IsNot Nothing Then
            Return authToken.AccessToken
        Else
            ' Throws only when no token exists at all; an expired token of the selected profile is
            ' refreshed instead.
            Throw New Exception("ServiceNow instance access_token is expired.")
        End If
    End Function

    ''' <summary>
    ''' Lists active domains through BaseURL and the given token rather than the selected profile,
    ''' so it can run during sign-in. It always returns a DomainModel collection: empty on errors,
    ''' on an empty BaseURL or when there are no rows. Otherwise the collection holds the results
    ''' plus a global entry, sorted by name.
    ''' </summary>
    Public Shared Function GetDomains(Optional ByVal _selectedProfileAuth As OrchestratorAuthToken = Nothing) As Object
        'sn call with updated GraphQL
        Dim domains As ObservableCollection(Of SOLDEREX.RPA.CONFIG.LIB.DomainModel) = New ObservableCollection(Of SOLDEREX.RPA.CONFIG.LIB.DomainModel)()
        ' Only active domains are queried, and the pagination limit caps the reply at 500 rows.
        Dim JsonQueryConditions As String = "active=true"
        Dim jsonData As String = JsonConvert.SerializeObject(New With {
            .query = "query($queryConditions:String)
                    {
                      GlideRecord_Query {
                        getDomains: domain(queryConditions: $queryConditions, pagination: {limit: 500}) {
                          _results {
                            sys_id {
                              value
                            }
                            name {
                              value
                            }
                            sys_domain{
                              displayValue
                            }
                          }
                          _rowCount
                        }
                      }
                    }",
            .variables = New With {.queryConditions = JsonQueryConditions}})

        Dim httpResponseContent As String = String.Empty
        ' SN domain call 
        If (Not (BaseURL Is Nothing)) And (Not (String.IsNullOrEmpty(BaseURL))) Then
            httpResponseContent = SendHttpPostRequest(jsonData, _selectedProfileAuth, BaseURL & OrchestratorAPIClient.GraphQLAPIRelativeUri)
        End If
        ' With an empty BaseURL nothing is sent. Deserializing the empty string yields Nothing, so
        ' the method falls through to the empty collection.
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
        If jsonResponse IsNot Nothing Then
            Dim ErrorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultArrayJToken As JToken = jsonResponse.SelectToken("data.GlideRecord_Query.getDomains._results")
            ' A reply that has errors and no data returns the empty collection, so the server's
            ' errors are not passed on to the caller.
            If resultArrayJToken Is Nothing And ErrorsJToken IsNot Nothing Then
                Return domains
            End If
            If resultArrayJToken IsNot Nothing Then
                For Each resultItem As JToken In resultArrayJToken
                    ' The name shown is the display value of sys_domain, not the queried name
                    ' field. The ID is the row's sys_id.
                    domains.Add(New DomainModel() With {
                            .ID = resultItem.SelectToken("sys_id.value").ToString(),
                            .Name = resultItem.SelectToken("sys_domain.displayValue").ToString()})
                Next
                If domains.Count > 0 Then
                    Dim domainModels As ObservableCollection(Of SOLDEREX.RPA.CONFIG.LIB.DomainModel) = New ObservableCollection(Of SOLDEREX.RPA.CONFIG.LIB.DomainModel)()
                    Dim list = domains.ToList()
                    ' A global entry is added only when at least one domain came back. Its ID
                    ' global then flows through GetSelectedDomain into later queries. For results
                    ' named b and a, the returned order is a, b, global.
                    domainModels.Add(New DomainModel() With {
                            .ID = "global",
                            .Name = "global"})
                    list.InsertRange(0, domainModels)
                    Dim sortedList = list.OrderBy(Function(domain) domain.Name).ToList()
                    domainModels = New ObservableCollection(Of DomainModel)(sortedList)
                    Return domainModels
                End If
            End If
        End If
        Return domains

    End Function

    ''' <summary>
    ''' Whatever the caller passes for queryConditions and domainId is replaced: the filter below is
    ''' always used, and the domain comes from the selected profile. The result is a
    ''' GraphQLErrorModel collection, the raw getPackages token when includeVersionsData is True, or
    ''' a Package collection, which is empty when nothing matched.
    ''' </summary>
    Public Shared Function GetPackages(Optional ByVal domainId As String = "", Optional ByVal includeVersionsData As Boolean = False, Optional ByVal queryConditions As String = "", Optional ByVal orderBy As String = "", Optional ByVal packageType As Integer = 0) As Object
        Dim packages As ObservableCollection(Of Package) = New ObservableCollection(Of Package)()
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        ' Excludes packages whose life-cycle status is this fixed record id. The version queries
        ' further down apply the same condition.
        queryConditions = "life_cycle_stage_status!=b4e8ca55b7620010ee0d3177ee11a95a"
        domainId = GetSelectedDomain()
        Dim jsonData As String = String.Empty
        ' A packageType of zero means no type filter, so the second query, which declares no
        ' $packageType variable, is sent instead.
        If packageType <> 0 Then
            jsonData = JsonConvert.SerializeObject(New With {
                .query = "query($domainId:String,$includeVersionsData:Boolean,$queryConditions:String,$orderBy:String,$packageType:Int)
                    {snRpaFdn{
                        RPAFoundationQueries{
                          getPackages(domainId: $domainId, includeVersionsData:$includeVersionsData, queryConditions: $queryConditions, orderBy: $orderBy, packageType: $packageType){
                            name
                            sysId
                            packageType {
                              value
                              displayValue
                            }
                            versions {
                              sysId
                               package {
                                        value
                                        displayValue
                                    }   
                              version
                              metadata
                              attachment{
                                         tableName
                                         sysId
                                         hash
                                    }
                            }
                          }
                        }
                      }}",
                .variables = New With {.domainId = domainId, .includeVersionsData = includeVersionsData, .queryConditions = queryConditions, .orderBy = orderBy, .packageType = packageType}})
        Else

            jsonData = JsonConvert.SerializeObject(New With {
                .query = "query($domainId:String,$includeVersionsData:Boolean$queryConditions:String,$orderBy:String)
                            {snRpaFdn{
                                RPAFoundationQueries{
                                  getPackages(domainId: $domainId, includeVersionsData:$includeVersionsData, queryConditions: $queryConditions, orderBy: $orderBy){
                                    name
                                    sysId
                                    packageType {
                                      value
                                      displayValue
                                    }
                                    versions {
                                      sysId
                                      package {
                                            value
                                            displayValue
                                          }   
                                      metadata
                                      version
                                      attachment{
                                        tableName
                                        sysId
                                        hash
                                         }
                                    }
                                  }
                                }
                              }}",
                .variables = New With {.domainId = domainId, .includeVersionsData = includeVersionsData, .queryConditions = queryConditions, .orderBy = orderBy}})
        End If
        ' SendHttpPostRequest returns an empty string for any status other than 200. That string
        ' parses to Nothing, and the method then returns the empty package collection.
        Dim httpResponseContent As String = SendHttpPostRequest(jsonData)
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)

        If jsonResponse IsNot Nothing Then
            Dim ErrorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultArrayJToken As JToken = jsonResponse.SelectToken("data.snRpaFdn.RPAFoundationQueries.getPackages")
            ' Top-level GraphQL errors take priority over errors inside the result. A non-empty
            ' collection is returned to the caller in place of data.
            errorModels = GetGraphQLResponseErrors(ErrorsJToken, resultArrayJToken)
            If (errorModels IsNot Nothing) And (errorModels.Count > 0) Then
                Return errorModels
            End If
            If resultArrayJToken IsNot Nothing Then
                ' With version data requested, the token is handed back unparsed, so the caller
                ' must read the nested versions and attachments itself.
                If includeVersionsData = True Then
                    Return resultArrayJToken
                ElseIf (resultArrayJToken IsNot Nothing) AndAlso (resultArrayJToken.Count > 0) Then
                    For Each resultItem As JToken In resultArrayJToken
                        ' Each package keeps both the numeric type value and its display text.
                        ' resultItem must contain sysId, name and packageType, or ToString fails
                        ' on Nothing.
                        packages.Add(New Package() With {
                            .ID = resultItem("sysId").ToString(),
                            .Name = resultItem("name").ToString(),
                            .PackageType = resultItem("packageType").SelectToken("displayValue").ToString(),
                                         .PackageTypeValue = resultItem("packageType").SelectToken("value").ToString()})
                    Next

                    Return packages
                End If
            End If
        End If
        Return packages
    End Function
    ''' <summary>
    ''' Reads versions of one package from the package-version table directly. The queryConditions
    ''' argument is replaced by the package id plus the life-cycle filter, and at most the first 20
    ''' rows come back. Each row also runs a nested attachment query, limited to one result, with
    ''' attachStringMatch as its condition.
    ''' </summary>
    Public Shared Function GetPackageVersions(ByVal packageId As String, Optional ByVal queryConditions As String = "") As Object
        Dim versions As ObservableCollection(Of PackageVersion) = New ObservableCollection(Of PackageVersion)()
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        Dim attachStringMatch = "table_sys_id=$$parent.sys_id$$"
        queryConditions = $"package={packageId}^life_cycle_stage_status!=b4e8ca55b7620010ee0d3177ee11a95a"
        Dim jsonData As String = JsonConvert.SerializeObject(New With {
            .query = "query($queryConditions: String,$_attachString:String!){
                              GlideRecord_Query {
                                packageVersionsNoQueryConditions: sn_rpa_fdn_package_version(queryConditions: $queryConditions, pagination: {limit: 20, offset: 0}) {
                                  _results {
                                            sys_id {
                                                value
                                            }
                                            version {
                                                value
                                            } 
                                            comments {
                                                value
                                            } 
                                            sys_created_by{
                                              value
                                            }
                                            sys_created_on{
                                              value
                                            }
                                            _query {
                                            queryAttachment: GlideRecord_Query {
                                                    sys_attachment(queryConditions: $_attachString, pagination: { limit: 1}) {
                                                        _results {
                                                            table_name {
                                                                value
                                                            }
                                                            sys_id {
                                                                value
                                                            }
                                                            file_name {
                                                                value
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        _rowCount
                                }
                                }
                            }",
            .variables = New With {._attachString = attachStringMatch, .queryConditions = queryConditions}})
        Dim httpResponseContent As String = SendHttpPostRequest(jsonData)
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
        If jsonResponse IsNot Nothing Then
            Dim ErrorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultArrayJToken As JToken = jsonResponse.SelectToken("data.GlideRecord_Query.packageVersionsNoQueryConditions._results")
            errorModels = GetGraphQLResponseErrors(ErrorsJToken, resultArrayJToken)
            If (errorModels IsNot Nothing) And (errorModels.Count > 0) Then
                Return errorModels
            End If
            If resultArrayJToken IsNot Nothing Then
                If (resultArrayJToken IsNot Nothing) And (resultArrayJToken.Count > 0) Then
                    For Each resultItem As JToken In resultArrayJToken
                        ' Each version must have at least one attachment row, because the first
                        ' element of the nested results is indexed without a check. A version with
                        ' none throws out of this method.
                        versions.Add(New PackageVersion() With {
                            .ID = resultItem.SelectToken("sys_id.value").ToString(),
                                     .Version = resultItem.SelectToken("version.value").ToString(),
                                     .Comments = resultItem.SelectToken("comments.value")?.ToString(),
                                     .CreatedAt = resultItem.SelectToken("sys_created_on.value").ToString(),
                                     .CreatedBy = resultItem.SelectToken("sys_created_by.value").ToString(),
                                         .sys_id = resultItem.SelectToken("_query.queryAttachment.sys_attachment._results")(0).SelectToken("sys_id.value").ToString()})
                    Next

                    Return versions
                End If
            End If
        End If
        Return versions
    End Function
    ''' <summary>
    ''' Lists processes for the selected domain and for the process type parsed from
    ''' ProjectTypeInfo._projectType. The enum's zero value is used when that text does not parse.
    ''' The result is an error collection, the data token, or Nothing when the reply is empty.
    ''' </summary>
    Public Shared Function GetProcesses() As Object
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        Dim projectType As Orchestrator.ProjectTypes = Nothing
        [Enum].TryParse(ProjectTypeInfo._projectType, projectType)

        Dim jsonData As String = JsonConvert.SerializeObject(New With {
            .query = "query($domainId:String,$processType:Int!,$queryConditions:String){
                              snRpaFdn {
                                RPAFoundationQueries {
                                  getProcesses(domainId: $domainId,processType: $processType,queryConditions: $queryConditions){
                                    result {
                                      data {
                                        sysId
                                        name
                                      }
                                      errors {
                                        message
                                        errorType
                                      }
                                    }
                                  }
                                }
                              }
                            }",
            .variables = New With {.domainId = GetSelectedDomain(), .queryConditions = "life_cycle_stage_status!=Retired", .processType = CInt(projectType)}})

        Dim httpResponseContent As String = SendHttpPostRequest(jsonData)
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
        If jsonResponse IsNot Nothing Then
            Dim errorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultJToken As JToken = jsonResponse.SelectToken("data.snRpaFdn.RPAFoundationQueries.getProcesses.result")
            errorModels = GetGraphQLResponseErrors(errorsJToken, resultJToken)
            If (errorModels IsNot Nothing) And (errorModels.Count > 0) Then
                Return errorModels
            End If
            Dim dataJtoken = resultJToken.SelectToken("data")
            If dataJtoken IsNot Nothing Then
                Return dataJtoken
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the robots of one process. The return contract matches GetProcesses: an error
    ''' collection, the data token, or Nothing.
    ''' </summary>
    Public Shared Function GetRobots(ProcessId As String) As Object
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        Dim jsonData As String = JsonConvert.SerializeObject(New With {
            .query = "
                      query($processId:String!){
                      snRpaFdn {
                        RPAFoundationQueries {
                          getRobots(processId: $processId){
                            result {
                              data {
                                sysId
                                name
                              }
                              errors {
                                message
                                errorType
                              }
                            }
                          }
                        }
                      }
                    }
                    ",
            .variables = New With {.processId = ProcessId}})

        Dim httpResponseContent As String = SendHttpPostRequest(jsonData)
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
        If jsonResponse IsNot Nothing Then
            Dim errorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultJToken As JToken = jsonResponse.SelectToken("data.snRpaFdn.RPAFoundationQueries.getRobots.result")
            errorModels = GetGraphQLResponseErrors(errorsJToken, resultJToken)
            If (errorModels IsNot Nothing) And (errorModels.Count > 0) Then
                Return errorModels
            End If
            Dim dataJToken = resultJToken.SelectToken("data")
            If dataJToken IsNot Nothing Then
                Return dataJToken
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the signed-in user and maps the reply onto User through the JsonProperty names
    ''' declared on that class. It returns an error collection, a User, or Nothing when there is no
    ''' reply or no user token.
    ''' </summary>
    Public Shared Function GetCurrentUser() As Object
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        Dim jsonData As String = JsonConvert.SerializeObject(New With {
            .query = "
                      query {
                              snRpaFdn {
                                RPAFoundationQueries {
                                  getCurrentUser {
                                            sysId
                                            userId
                                            firstName
                                            lastName
                                            roles
                                        }
                                }
                              }
                            }
                    "})

        Dim httpResponseContent As String = SendHttpPostRequest(jsonData)
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
        If jsonResponse IsNot Nothing Then
            Dim errorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultJToken As JToken = jsonResponse.SelectToken("data.snRpaFdn.RPAFoundationQueries.getCurrentUser")
            errorModels = GetGraphQLResponseErrors(errorsJToken, resultJToken)
            If (errorModels IsNot Nothing) And (errorModels.Count > 0) Then
                Return errorModels
            End If
            If resultJToken IsNot Nothing Then
                Return JsonConvert.DeserializeObject(Of User)(resultJToken.ToString())
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads versions through the RPA foundation query rather than the table query. This form
    ''' applies no row limit and takes each version's attachment sysId straight from the attachment
    ''' field.
    ''' </summary>
    Public Shared Function GetPackageVersions(ByVal packageId As String) As Object
        Dim versions As ObservableCollection(Of PackageVersion) = New ObservableCollection(Of PackageVersion)()
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        Dim queryConditions = $"package={packageId}^life_cycle_stage_status!=b4e8ca55b7620010ee0d3177ee11a95a"
        Dim jsonData As String = JsonConvert.SerializeObject(New With {
            .query = "query($queryConditions:String)
                    {
                      snRpaFdn {
                        RPAFoundationQueries {
                          getPackageVersions(queryConditions: $queryConditions) {
                            sysId
                            version
                            metadata
                            sysCreatedBy
                            comments
                            sysCreatedOn
                            attachment {
                              sysId
                              tableSysId
                              hash
                            }
                          }
                        }
                      }
                    }",
            .variables = New With {.queryConditions = queryConditions}})

        Dim httpResponseContent As String = SendHttpPostRequest(jsonData)
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
        If jsonResponse IsNot Nothing Then
            Dim ErrorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultArrayJToken As JToken = jsonResponse.SelectToken("data.snRpaFdn.RPAFoundationQueries.getPackageVersions")
            errorModels = GetGraphQLResponseErrors(ErrorsJToken, resultArrayJToken)
            If (errorModels IsNot Nothing) And (errorModels.Count > 0) Then
                Return errorModels
            End If
            If resultArrayJToken IsNot Nothing Then
                If (resultArrayJToken IsNot Nothing) And (resultArrayJToken.Count > 0) Then
                    For Each resultItem As JToken In resultArrayJToken
                        versions.Add(New PackageVersion() With {
                            .ID = resultItem.SelectToken("sysId").ToString(),
                                     .Version = resultItem.SelectToken("version").ToString(),
                                     .Comments = resultItem.SelectToken("comments")?.ToString(),
                                     .CreatedAt = resultItem.SelectToken("sysCreatedOn").ToString(),
                                     .CreatedBy = resultItem.SelectToken("sysCreatedBy").ToString(),
                                         .sys_id = resultItem.SelectToken("attachment.sysId").ToString()})
                    Next

                    Return versions
                End If
            End If
        End If
        Return versions
    End Function
    ''' <summary>
    ''' Looks up one version by package name and version name. Exactly one row yields a
    ''' SkillPackageModel with the version and its attachment ids. No rows yields an empty model,
    ''' more than one row throws, and GraphQL errors come back as an error collection.
    ''' </summary>
    Public Shared Function GetSkillPackageVersions(ByVal packageName As String, versionName As String) As Object
        Dim skillPackage As SkillPackageModel = New SkillPackageModel
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        Dim queryConditions = $"package.name={packageName}^version={versionName}^life_cycle_stage_status!=b4e8ca55b7620010ee0d3177ee11a95a"
        Dim jsonData As String = JsonConvert.SerializeObject(New With {
            .query = "query($queryConditions:String)
                    {
                      snRpaFdn {
                        RPAFoundationQueries {
                          getPackageVersions(queryConditions: $queryConditions) {
                            version
                            metadata
                            attachment {
                              sysId
                              tableSysId
                            }
                          }
                        }
                      }
                    }",
            .variables = New With {.queryConditions = queryConditions}})

        Dim httpResponseContent As String = SendHttpPostRequest(jsonData)
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
        If jsonResponse IsNot Nothing Then
            Dim ErrorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultArrayJToken As JToken = jsonResponse.SelectToken("data.snRpaFdn.RPAFoundationQueries.getPackageVersions")
            errorModels = GetGraphQLResponseErrors(ErrorsJToken, resultArrayJToken)
            If (errorModels IsNot Nothing) And (errorModels.Count > 0) Then
                Return errorModels
            End If
            If resultArrayJToken IsNot Nothing Then
                If (resultArrayJToken IsNot Nothing) And (resultArrayJToken.Count > 0) Then
                    ' The loop runs exactly once here, because the count has just been checked to
                    ' be 1.
                    If resultArrayJToken.Count = 1 Then
                        For Each resultItem As JToken In resultArrayJToken
                            skillPackage = New SkillPackageModel() With {
                            .version = resultItem.SelectToken("version").ToString(),
                             .tableSysId = resultItem.SelectToken("attachment.tableSysId").ToString(),
                             .sysId = resultItem.SelectToken("attachment.sysId").ToString()}
                        Next

                        Return skillPackage
                    Else
                        Throw New Exception("Package Should not have more than one attachments.")
                    End If
                End If
            End If
        End If
        Return skillPackage
    End Function
    ''' <summary>
    ''' Reads the code-signing settings and falls back to False for both keys. Every failure is
    ''' logged and the defaults are returned: an empty reply, invalid JSON, errors at either level
    ''' or a missing result. Only a complete reply replaces them, for example codeSigningRequired
    ''' true and ignoreCertificateExpiryDate false give CodeSigningRequired True and
    ''' IgnoreCertificateExpiry False.
    ''' </summary>
    Public Shared Function GetCodeSigningSettings() As Dictionary(Of String, Boolean)
        Dim codeSigningConfig As New Dictionary(Of String, Boolean) From {
            {CodeSigningRequiredKey, False},
            {IgnoreCertificateExpiryKey, False}
        }
        Try
            Dim httpResponseContent As String = SendHttpPostRequest(
                JsonConvert.SerializeObject(
                    New With {
                    .query = "query
                    {
                      snRpaFdn {
                        RPAFoundationQueries {
                          getRPAConfig {
                            result {
                              data {
                                codeSigningRequired
                                ignoreCertificateExpiryDate
                              }
                              errors {
                                errorType
                                message
                              }
                              success
                            }
                          }
                        }
                      }
                    }",
                    .variables = Nothing}))

            If String.IsNullOrEmpty(httpResponseContent) Then
                Throw New Exception("Received empty response.")
            End If

            Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
            If jsonResponse Is Nothing Then
                Throw New Exception("Unable to retrieve code signing preferences from RPA Hub, using the default values #CodeSigningRequired: False | #IgnoreCertificateExpiry: False. Received invalid json response.")
            End If

            ' ParseError throws when errors exist. The Catch below logs the exception and leaves
            ' the defaults in place.
            ParseError(jsonResponse.SelectToken("errors"))

            Dim resultJtoken = jsonResponse.SelectToken("data.snRpaFdn.RPAFoundationQueries.getRPAConfig.result")

            If resultJtoken Is Nothing Then
                Throw New Exception("Received empty result.")
            End If

            ParseError(resultJtoken.SelectToken("errors"))

            ' Both flags are converted from the JSON tokens under data. The new dictionary is
            ' assigned only after both conversions succeed.
            Dim codeSigningRequired As Boolean = resultJtoken.SelectToken("data.codeSigningRequired")
            Dim ignoreCertificateExpiryDate As Boolean = resultJtoken.SelectToken("data.ignoreCertificateExpiryDate")
            codeSigningConfig = New Dictionary(Of String, Boolean) From {
                {CodeSigningRequiredKey, codeSigningRequired},
                {IgnoreCertificateExpiryKey, ignoreCertificateExpiryDate}
            }
        Catch ex As Exception
            Logger.Write(ex)
        End Try

        Return codeSigningConfig
    End Function

    ''' <summary>
    ''' Turns a GraphQL errors array into one exception whose text lists each entry's errorType,
    ''' which may be absent, and its message, with a blank line after each entry. It does nothing
    ''' for Nothing or an empty array.
    ''' </summary>
    Private Shared Sub ParseError(errorTokens As JToken)
        If errorTokens IsNot Nothing AndAlso errorTokens.Count > 0 Then
            Dim sbErrorMessages As New Text.StringBuilder()
            For Each errorToken In errorTokens
                sbErrorMessages.AppendLine(errorToken("errorType")?.ToString())
                ' An entry with no message property fails here with a null reference instead of
                ' producing the aggregated message.
                sbErrorMessages.AppendLine(errorToken("message").ToString())
                sbErrorMessages.AppendLine()
            Next
            If sbErrorMessages.Length > 0 Then
                Throw New Exception(sbErrorMessages.ToString())
            End If
        End If
    End Sub

    ''' <summary>
    ''' The single transport for every GraphQL call. It attaches a client certificate in MTLS mode,
    ''' and a Bearer header in OAuth mode or a Basic header in Basic mode. It then posts the JSON
    ''' and blocks until the reply arrives. The body is returned only for status 200; any other
    ''' status gives an empty string, which callers treat as no data.
    ''' </summary>
    Public Shared Function SendHttpPostRequest(jsonData As String, Optional ByVal _selectedAuthToken As OrchestratorAuthToken = Nothing, Optional ByVal _domainURL As String = Nothing) As String
        Dim httpResponseContent As String = String.Empty
        Using handler As New HttpClientHandler()
            If Orchestrator.Current.AuthenticationMode = AuthenticationModes.MTLS Then
                handler.ClientCertificates.Add(Orchestrator.Current.AuthCert)
            End If
            Using client As New HttpClient(handler)
                ' SN domain call
                client.BaseAddress = New Uri(If(((Not (_domainURL Is Nothing)) And (Not (String.IsNullOrEmpty(_domainURL)))), _domainURL, GraphQLAPIUri()))

                If Orchestrator.Current.AuthenticationMode = AuthenticationModes.OAuth Then
                    'Bearer token
                    client.DefaultRequestHeaders.Add("Authorization", "Bearer " & OrchestratorAPIClient.GetAccessToken(_selectedAuthToken))
                ElseIf Orchestrator.Current.AuthenticationMode = AuthenticationModes.Basic Then
                    'Basic auth
                    client.DefaultRequestHeaders.Add("Authorization", "Basic " & Orchestrator.Current.AuthToken.access_token)
                End If
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
                Dim request As New HttpRequestMessage() With {
                        .Method = HttpMethod.Post,
                        .Content = New StringContent(jsonData, Encoding.UTF8, "application/json")
                        }
                ' Blocking on Result means network failures surface as an AggregateException from
                ' this call. The empty-string result applies only to replies that arrive with
                ' another status.
                Dim response = client.SendAsync(request).Result
                If response IsNot Nothing AndAlso response.StatusCode = HttpStatusCode.OK Then
                    httpResponseContent = response.Content.ReadAsStringAsync().Result
                End If
            End Using
        End Using

        Return httpResponseContent
    End Function

    ''' <summary>
    ''' Downloads an attachment's file as bytes using the selected profile's URL and access token.
    ''' The token is read directly, not through GetAccessToken, so no refresh happens here. On a
    ''' status other than 200, errorResponse gets the reply body and the result is Nothing.
    ''' Exceptions are logged and also give Nothing.
    ''' </summary>
    Public Shared Function GetPackage(attachmentId As String, ByRef errorResponse As String) As Byte()
        Dim packageBytes As Byte() = Nothing
        Try
            Dim request As System.Net.HttpWebRequest = WebRequest.Create(String.Format("{0}/api/now/attachment/{1}/file", GlobalConfiguration.Current.SelectedOrchestratorProfile.Url, attachmentId))
            request.UseDefaultCredentials = False

            request.Method = "GET"
            request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & GlobalConfiguration.Current.SelectedOrchestratorProfile.AuthToken.AccessToken)
            Dim response As HttpWebResponse = Nothing
            Try
                response = request.GetResponse()
            Catch exWeb As WebException
                ' The error reply is kept so that its body can be copied into errorResponse below.
                response = exWeb.Response
            End Try
            Using response
                If response.StatusCode = HttpStatusCode.OK Then
                    Using ms = New MemoryStream()
                        response.GetResponseStream().CopyTo(ms)
                        packageBytes = ms.ToArray()
                    End Using
                Else
                    Using sr As New StreamReader(response.GetResponseStream())
                        errorResponse = sr.ReadToEnd()
                    End Using
                End If
            End Using
        Catch ex As Exception
            Logger.Write(ex)
        End Try

        Return packageBytes
    End Function

    ''' <summary>
    ''' Returns the ID of the selected profile's chosen domain, or an empty string when no domain is
    ''' chosen. A selected profile must exist, because it is read without a null check.
    ''' </summary>
    Public Shared Function GetSelectedDomain() As String
        'Get New selected domain only for SN imports
        Dim selectedDomain As DomainModel = Nothing
        Dim domainId = String.Empty
        selectedDomain = GlobalConfiguration.Current.SelectedOrchestratorProfile.SelectedDomainProfile
        If Not (selectedDomain Is Nothing) Then
            domainId = If(Not (selectedDomain Is Nothing), selectedDomain.ID, "")
        End If
        Return domainId
    End Function
    ''' <summary>
    ''' Result of CreatePackages and CreatePackageVersions, pairing the package with the version the
    ''' mutation created. Both properties stay Nothing when the reply carried no data.
    ''' </summary>
    Public Class CreatePackageModel
        Public Property Package As Package
        Public Property PackageVersion As PackageVersion
    End Class
    ''' <summary>
    ''' Creates a package together with its first version. The domainId argument is replaced by
    ''' GetSelectedDomain. It returns an error collection, or a CreatePackageModel whose package has
    ''' ID and name and whose version has ID and version number.
    ''' </summary>
    Public Shared Function CreatePackages(ByVal hashcode As String, ByVal name As String, ByVal description As String, ByVal packageType As Integer, ByVal metadata As String, ByVal comments As String, Optional domainId As String = "") As Object
        Dim createdPackage As CreatePackageModel = New CreatePackageModel
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        domainId = GetSelectedDomain()
        Dim jsonData As String = JsonConvert.SerializeObject(New With {
            .query = "mutation($name: String!,$description: String!,$packageType: Int!,$metadata: String!,$comments: String!,$domainId:String,$hashCode:String!)
                                              {
                                                snRpaFdn 
                                                    {
                                                        RPAFoundationQueries 
                                                            {
                                                                createPackage(name: $name,description: $description,packageType: $packageType,metadata: $metadata,comments: $comments,domainId:$domainId,hashCode:$hashCode) 
                                                                    {
                                                                      result {
                                                                              data {
                                                                                package {
                                                                                  sysId
                                                                                  name
                                                                                }
                                                                                packageVersion {
                                                                                  sysId
                                                                                  version
                                                                                  package {
                                                                                    displayValue
                                                                                  }
                                                                                }
                                                                              }
                                                                              errors {
                                                                                errorType
                                                                                message
                                                                              }
                                                                            }
                                                                        }
                                                                    }
                                                            }
                                                    }
                                              
                                    ",
            .variables = New With {.name = name, .description = description, .packageType = packageType, .metadata = metadata, .comments = comments, .domainId = domainId, .hashCode = hashcode}})
        Dim httpResponseContent As String = SendHttpPostRequest(jsonData)
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
        If jsonResponse IsNot Nothing Then
            Dim errorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultJToken As JToken = jsonResponse.SelectToken("data.snRpaFdn.RPAFoundationQueries.createPackage.result")
            errorModels = GetGraphQLResponseErrors(errorsJToken, resultJToken)
            If (errorModels IsNot Nothing) And (errorModels.Count > 0) Then
                Return errorModels
            End If
            If resultJToken IsNot Nothing Then
                Dim dataJtoken = resultJToken.SelectToken("data")
                ' When data is empty or missing, the empty model is returned, so callers must
                ' check for Nothing properties as well as for errors.
                If dataJtoken IsNot Nothing AndAlso dataJtoken.Count > 0 Then
                    createdPackage.Package = New Package() With {
                                                    .ID = dataJtoken.SelectToken("package.sysId").ToString(),
                                                    .Name = dataJtoken.SelectToken("package.name").ToString()
                                                    }
                    createdPackage.PackageVersion = New PackageVersion() With {
                                                    .ID = dataJtoken.SelectToken("packageVersion.sysId").ToString(),
                                                    .Version = dataJtoken.SelectToken("packageVersion.version").ToString()
                                                    }
                    Return createdPackage
                End If
            End If
        End If
        Return createdPackage
    End Function
    ''' <summary>
    ''' Adds a version to an existing package. The return contract matches CreatePackages, but the
    ''' package part carries only the name.
    ''' </summary>
    Public Shared Function CreatePackageVersions(ByVal hashCode As String, ByVal metadata As String, packageSysId As String, comments As String) As Object
        Dim createdPackage As CreatePackageModel = New CreatePackageModel
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        Dim jsonData As String = JsonConvert.SerializeObject(New With {
            .query = "mutation($metadata: String!,$packageSysId:String!,$comments: String!,$hashCode: String!)
                                              {
                                                snRpaFdn 
                                                    {
                                                        RPAFoundationQueries 
                                                            {
                                                                createPackageVersion(metadata: $metadata,packageSysId:$packageSysId,comments: $comments,hashCode: $hashCode) 
                                                                    {
                                                                      result {
                                                                              data {
                                                                                package {
                                                                                  sysId
                                                                                  name
                                                                                }
                                                                                packageVersion {
                                                                                  sysId
                                                                                  version
                                                                                  package {
                                                                                    displayValue
                                                                                  }
                                                                                }
                                                                              }
                                                                              errors {
                                                                                errorType
                                                                                message
                                                                              }
                                                                            }
                                                                        }
                                                                    }
                                                            }
                                                    }
                                              
                                    ",
            .variables = New With {.metadata = metadata, .packageSysId = packageSysId, .comments = comments, .hashCode = hashCode}})

        Dim httpResponseContent As String = SendHttpPostRequest(jsonData)
        Dim jsonResponse As JObject = JsonConvert.DeserializeObject(Of JObject)(httpResponseContent)
        If jsonResponse IsNot Nothing Then

            Dim errorsJToken As JToken = jsonResponse.SelectToken("errors")
            Dim resultJToken As JToken = jsonResponse.SelectToken("data.snRpaFdn.RPAFoundationQueries.createPackageVersion.result")
            errorModels = GetGraphQLResponseErrors(errorsJToken, resultJToken)
            If (errorModels IsNot Nothing) And (errorModels.Count > 0) Then
                Return errorModels
            End If
            If resultJToken IsNot Nothing Then
                Dim dataJtoken = resultJToken.SelectToken("data")
                If dataJtoken IsNot Nothing AndAlso dataJtoken.Count > 0 Then
                    ' The package name comes from the version's package display value. The package
                    ' ID is not set, since the caller already passed packageSysId.
                    createdPackage.Package = New Package() With {
                                                    .Name = dataJtoken.SelectToken("packageVersion.package.displayValue").ToString()
                                                    }
                    createdPackage.PackageVersion = New PackageVersion() With {
                                                    .ID = dataJtoken.SelectToken("packageVersion.sysId").ToString(),
                                                    .Version = dataJtoken.SelectToken("packageVersion.version").ToString()
                                                    }
                    Return createdPackage
                End If
            End If
        End If

        Return createdPackage
    End Function

    ''' <summary>
    ''' Collects errors from the top-level errors token first, and returns as soon as that list is
    ''' non-empty. Only when it is empty does it look at an errors token inside the result. It never
    ''' returns Nothing. Any exception, such as an entry with no message, is swallowed, and the
    ''' entries gathered before it are returned.
    ''' </summary>
    Public Shared Function GetGraphQLResponseErrors(schemaErrorJToken As JToken, resultArrayJToken As JToken) As ObservableCollection(Of GraphQLErrorModel)
        Dim errorModels As ObservableCollection(Of GraphQLErrorModel) = New ObservableCollection(Of GraphQLErrorModel)()
        Try
            If schemaErrorJToken IsNot Nothing Then
                If (schemaErrorJToken.Count > 0) Then
                    For Each errorItem As JToken In schemaErrorJToken
                        errorModels.Add(New GraphQLErrorModel() With {
                                        .message = errorItem("message").ToString(),
                                        .errorType = errorItem("errorType")?.ToString()
                                        })
                    Next
                    Return errorModels
                End If
            End If
            If resultArrayJToken IsNot Nothing Then
                Dim errorsJToken As JToken = resultArrayJToken.SelectToken("errors")
                If (errorsJToken IsNot Nothing) AndAlso (errorsJToken.Count > 0) Then
                    For Each resultItem As JToken In errorsJToken
                        errorModels.Add(New GraphQLErrorModel() With {
                                        .message = resultItem("message").ToString(),
                                        .errorType = resultItem("errorType")?.ToString()
                                        })
                    Next
                    Return errorModels
                End If
            End If
        Catch ex As Exception
        End Try
        Return errorModels
    End Function
    ''' <summary>
    ''' Revokes the access token and then the refresh token held in Orchestrator.Current. Both
    ''' requests are sent before either outcome is checked. It returns True only when both succeed,
    ''' for example access revoked and refresh not revoked gives False. It also returns False when
    ''' there is no authenticated profile.
    ''' </summary>
    Public Shared Function RevokeAuthenticationTokens() As Boolean
        'revoke token if profile is set
        ' revoke both access & refresh tokens
        'Check selected orchestrator
        If GlobalConfiguration.CheckCurrentAuthenticatedProfile() Then
            Dim accessTokenRevoked As Boolean = RevokeToken(Orchestrator.Current.AuthToken.access_token)
            Dim refreshTokenRevoked As Boolean = RevokeToken(Orchestrator.Current.AuthToken.refresh_token)
            If accessTokenRevoked = False Then
                Return False
            End If
            Return refreshTokenRevoked
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Asks the instance to revoke one token, which is sent in the query string with an empty body.
    ''' It returns False without any request for an empty token, True only for status 200 and False
    ''' for any other status. It throws only when no reply arrives at all.
    ''' </summary>
    Public Shared Function RevokeToken(ByVal token As String) As Boolean
        If String.IsNullOrEmpty(token) Then
            Return False
        End If
        Dim httpWebRequest As HttpWebRequest = WebRequest.Create(
            String.Format("{0}/oauth_revoke_token.do?token={1}", Orchestrator.Current.URL, token))
        httpWebRequest.Method = "POST"
        httpWebRequest.ContentType = "application/x-www-form-urlencoded"
        ' Opening and closing the request stream writes the empty body before the response is
        ' requested.
        Using requestStream As Stream = httpWebRequest.GetRequestStream()
            Dim sw As New StreamWriter(requestStream)
            sw.Close()
        End Using
        Dim response As HttpWebResponse = Nothing
        Try
            response = httpWebRequest.GetResponse()
        Catch exWeb As WebException
            SOLDEREX.RPA.LIB.SCHEMAS.Logger.Write(exWeb) 'otherwise ignore, in case of "bad request", token is already invalidated/expired/non-existing
            response = exWeb.Response  ' no need to throw access_token is expired.
        End Try
        If response Is Nothing Then
            Throw New Exception("Response was empty, Failed to revoke the access token.")
        End If
        Using response
            If response.StatusCode = HttpStatusCode.OK Then
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Chooses the window title from the running executable: the robot process gets one title, and
    ''' every other process gets the studio title.
    ''' </summary>
    Public Shared Function GetWindowTittle() As String
        Dim moduleName = System.Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName.ToUpper()
        If moduleName = RDAProcessName Then
            Return "Attended Robot"
        End If
        Return "RPA Desktop Design Studio"
    End Function

    ''' <summary>
    ''' Same executable test as the window title. The robot process uses RDAAgentID and any other
    ''' process uses StudioAgentID.
    ''' </summary>
    Public Shared Function GetRPAHubAgentAuthID() As String
        Dim moduleName = System.Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName.ToUpper()
        If moduleName = RDAProcessName Then
            Return RDAAgentID
        End If
        Return StudioAgentID
    End Function

    ''' <summary>
    ''' With the built-in browser, the apprpa redirect is used for every process. With an external
    ''' browser, the robot process gets snrda and any other process gets snrpa.
    ''' </summary>
    Public Shared Function GetRPAHubRedirectURL()
        Dim moduleName = System.Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName.ToUpper()
        If UseExternalBrowser = False Then
            Return RedirectInBuiltBrowserUrl
        End If
        If moduleName = RDAProcessName Then
            Return RedirectRDAUrl
        End If
        Return RedirectUrl
    End Function

    ''' <summary>
    ''' A VB array declared with bound length has length plus 1 elements, so a call with 32 fills 33
    ''' random bytes. Since 33 is a multiple of 3, that encodes to 44 characters with no padding.
    ''' </summary>
    Private Shared Function GenerateRandomDataBase64url(ByVal length As Short) As String
        Dim cryptRNG = New RNGCryptoServiceProvider()
        Dim bytes = New Byte(length) {}
        cryptRNG.GetBytes(bytes)
        Return Base64UrlEncodeNoPadding(bytes)
    End Function

    ''' <summary>
    ''' The verifier is base64url text, so its ASCII bytes are exactly its characters. The hash of
    ''' them becomes the code_challenge.
    ''' </summary>
    Private Shared Function Sha256Ascii(ByVal text As String) As Byte()
        Dim bytes = Encoding.ASCII.GetBytes(text)
        Using sha256 = New SHA256Managed()
            Return sha256.ComputeHash(bytes)
        End Using
    End Function

    ''' <summary>
    ''' Converts standard Base64 to the URL-safe alphabet and strips the padding, so the result fits
    ''' in query strings unescaped. For example ab+/cd== becomes ab-_cd.
    ''' </summary>
    Private Shared Function Base64UrlEncodeNoPadding(ByVal buffer As Byte()) As String
        Dim base64 As String = Convert.ToBase64String(buffer)
        base64 = base64.Replace("+", "-") _
        .Replace("/", "_") _
        .Replace("=", "")
        Return base64
    End Function

    ''' <summary>
    ''' First step of sign-in. It creates a fresh state and PKCE verifier and records the instance
    ''' URL and browser choice in the shared fields. It then builds the authorization URL, which
    ''' carries the SHA-256 challenge of the verifier with method S256 and an empty scope.
    ''' </summary>
    Public Shared Function GetAuthenticalUrl(ByVal _baseUrl As String, Optional _useExternalBrowser As Boolean = False) As String

        state = GenerateRandomDataBase64url(32)
        codeVerifier = GenerateRandomDataBase64url(32)
        Dim codeChallenge As String = Base64UrlEncodeNoPadding(Sha256Ascii(codeVerifier))

        BaseURL = _baseUrl
        UseExternalBrowser = _useExternalBrowser

        Return String.Format("{0}/oauth_auth.do?response_type=code&state={1}&client_id={2}&scope=&redirect_uri={3}&code_challenge={4}&code_challenge_method=S256",
            _baseUrl, state, GetRPAHubAgentAuthID(), GetRPAHubRedirectURL(), codeChallenge)
    End Function

    ''' <summary>
    ''' Handles the redirect that ends the browser sign-in. A URI that does not start with the
    ''' current redirect returns Nothing. Otherwise it throws on an error parameter, on a state
    ''' mismatch or on a missing code. It then exchanges the code through GetAccessTokens and
    ''' returns the token stamped with the time taken before the exchange.
    ''' </summary>
    Public Shared Function OnAuthCallback(ByVal uri As Uri) As OrchestratorAuthToken
        If uri IsNot Nothing AndAlso uri.AbsoluteUri IsNot Nothing AndAlso
                uri.AbsoluteUri.StartsWith(GetRPAHubRedirectURL()) Then
            Dim queryParams As NameValueCollection = HttpUtility.ParseQueryString(uri.Query)
            Dim errorParam As String = queryParams.Get("error")
            If errorParam IsNot Nothing Then
                Throw New Exception(errorParam)
            End If

            Dim stateParam As String = queryParams.Get("state")
            ' Only the state from the latest GetAuthenticalUrl call is accepted, which ties this
            ' callback to the sign-in this process started.
            If stateParam <> state Then
                Throw New Exception("Received invalid state.")
            End If

            Dim codeParam As String = queryParams.Get("code")
            If String.IsNullOrEmpty(codeParam) Then
                Throw New Exception("Received invalid code.")
            End If

            Dim issuedAt As DateTime = DateTime.UtcNow

            Dim result = OrchestratorAPIClient.GetAccessTokens(codeParam)
            If String.IsNullOrEmpty(result) Then
                Throw New Exception("Failed to obtain an access token.")
            End If

            Dim authToken As OrchestratorAuthToken = JsonConvert.DeserializeObject(Of OrchestratorAuthToken)(result)
            If authToken Is Nothing Then
                Throw New Exception("Failed to obtain an access token")
            End If

            If Not String.IsNullOrEmpty(authToken.AccessToken) AndAlso
                String.IsNullOrEmpty(authToken.Error) Then
                authToken.IssuedTimeUtc = issuedAt
                Return authToken
            Else
                ' A parsed reply with no access token or with an error is thrown as the server's
                ' error and its description, joined by a space.
                Throw New Exception(authToken.Error & " " & authToken.ErrorDescription)
            End If

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Shape of the getCurrentUser reply, with each property bound to the GraphQL field name in its
    ''' JsonProperty attribute. Roles holds the user's role names as an array.
    ''' </summary>
    Public Class User
        <JsonProperty(PropertyName:="sysId")>
        Public Property Id As String
        <JsonProperty(PropertyName:="userId")>
        Public Property UserId As String
        <JsonProperty(PropertyName:="firstName")>
        Public Property FirstName As String
        <JsonProperty(PropertyName:="lastName")>
        Public Property LastName As String
        <JsonProperty(PropertyName:="roles")>
        Public Property Roles As String()
    End Class

End Class
