' Downloads the folder list of a matter from the documents web API. GetMatterFolders shows a
' status form, gets an auth token and calls GetMatterFoldersFromDocsApi, and its Finally always
' hides the form. The helper builds the URL from configuration, applies the shared headers, sends
' a synchronous GET and deserializes the JSON list. Both functions return Nothing on failure, and
' thrown errors are logged and shown to the user.
Imports System.Net.Http
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.Modules.Auth
Imports BrilaTro.Tools
Imports Newtonsoft.Json

Friend Module MatterFolders

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("MatterFolders")

    ''' <summary>
    ''' The token service is resolved once, when the module is first used, and is then shared by
    ''' every request.
    ''' </summary>
    Private _tokenService As ITokenService = ServiceLocator.Resolve(Of ITokenService)

    Public Function GetMatterFolders(matterId As String) As List(Of MatterFolder)

        Dim matterFolderData As List(Of MatterFolder) = Nothing

        Try
            StatusForm.StatusFormShow("Loading Folders...")
            Dim authToken As String = LeapAuth.GetAuthToken
            ' A missing token is turned into an exception so the Catch reports it. The function
            ' then returns Nothing.
            If authToken Is Nothing Then Throw New BrilaTroException("Unable to download Matter Folders.", New BrilaTroException("The AuthToken we got is NOTHING"))
            matterFolderData = GetMatterFoldersFromDocsApi(authToken, matterId)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            StatusForm.StatusFormHide()
        End Try

        Return matterFolderData

    End Function

    ''' <summary>
    ''' Returns Nothing with no message when the server URL or matter id is empty, or when the
    ''' response status is not a success.
    ''' </summary>
    Private Function GetMatterFoldersFromDocsApi(authToken As String, matterId As String) As List(Of MatterFolder)
        Dim matterFolderData As List(Of MatterFolder) = Nothing
        Try

            ' The matter id is inserted into the path exactly as given, with no escaping.
            Dim uri = String.Format("/api/v1/matters/{0}/folders", matterId)
            Dim ServerUrl As String = ApiTools.GetDocsApiFromDesktopConfig()
            If String.IsNullOrEmpty(ServerUrl) OrElse String.IsNullOrEmpty(matterId) Then
                Return Nothing
            End If
            ' The server URL and path are joined with no separator added, because the path already
            ' begins with a slash.
            uri = String.Format("{0}{1}", ServerUrl, uri)

            Dim request = New HttpRequestMessage()
            request.RequestUri = New Uri(uri)
            request.Method = HttpMethod.[Get]
            ApiRequestHelper.ApplyDefaultRequestHeaders(request, authToken, _tokenService)

            Using client = New HttpClient()
                ' Reading .Result blocks the calling thread until the response arrives. Failures
                ' are raised wrapped in an AggregateException, which the Catch reports.
                Dim response As HttpResponseMessage = client.SendAsync(request).Result

                If response.IsSuccessStatusCode Then
                    Dim contents = response.Content.ReadAsStringAsync().Result
                    ' A JSON body of null deserializes to Nothing.
                    matterFolderData = JsonConvert.DeserializeObject(Of List(Of MatterFolder))(contents)
                End If

            End Using
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return matterFolderData
    End Function

End Module
