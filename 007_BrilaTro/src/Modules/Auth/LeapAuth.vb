Imports System.IO
Imports System.Net
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Utils
Imports PDFPrinting


Namespace Modules.Auth

Public Module LeapAuth

    Private ReadOnly _logger As Logging.ILogger = Logging.LoggerFactory.Create("LeapAuth")

    Private ReadOnly _tokenService As ITokenService = ServiceLocator.Resolve(Of ITokenService)()

    Private _currentUserGuid As String



#Region "user info"
    ''' <summary>
    ''' Gets the user info based upon an access token
    ''' </summary>
    ''' <returns>user info object</returns>
    Public Function GetUserInfo(accesstoken As String) As LeapAuthUserInfo
        Dim userInfo As LeapAuthUserInfo = Nothing
        Try
            Dim leapauthloginurl = ApiTools.GetLeapAuthLoginURLFromDesktopConfig()

            ' The path is appended directly, so the configured login URL must end with a slash:
            ' ".../" + "api/userinfo".
            Dim request As WebRequest = WebRequest.Create($"{leapauthloginurl}api/userinfo")
            request.Method = "GET"
            request.ContentLength = 0
            ApiRequestHelper.ApplyDefaultRequestHeaders(request, accesstoken, _tokenService)
            Dim response = request.GetResponse
            Dim responseReader = New StreamReader(response.GetResponseStream())
            userInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LeapAuthUserInfo)(responseReader.ReadToEnd)
        Catch exception As Exception
            ' The user sees a message only when the network check fails. Otherwise the error is
            ' just logged, and either way Nothing is returned.
            If Not NetworkUtil.CanPingUri(Nothing) Then

                Dim elriZaAppException = New BrilaTroException($"You appear to be working offline.{Environment.NewLine}{My.AutomationSettings.ApplicationName} cannot complete this action.", exception)
                _logger.Error(elriZaAppException, Nothing)
                ErrorHandlerUtils.ShowExpectedError(elriZaAppException, My.AutomationSettings.ApplicationName, "")
            Else
                _logger.Error(exception, Nothing)
            End If
        End Try
        Return userInfo

    End Function

#End Region

    ''' <summary>
    ''' Gets a user's current AuthToken from the ITokenService.
    '''
    ''' Will also clear the current token when the already existent UserGUID does not match the current LEAP session's UserGUID.
    ''' </summary>
    Public Function GetAuthToken() As String
        GetAuthToken = Nothing

        Try
            ' In a preview pane instance this returns Nothing without touching the token service.
            If Not CurrentProcessIsNotPreviewPaneInstance() Then
                Return GetAuthToken
            End If

            Dim tokenService = ServiceLocator.Resolve(Of ITokenService)()

            'if we don't already have the user GUID set, set it so we can compare it when we get called again
            If _currentUserGuid <> My.UserInformation.UserInformation.UserGUID.ToString() _
            Then
                ' _currentUserGuid starts as Nothing, so the first call always clears the token.
                ' Any later change of user also clears it, so one user's token is never returned
                ' for another.
                _currentUserGuid = My.UserInformation.UserInformation.UserGUID.ToString()
                tokenService.ClearCurrentToken()
            End If

            ' Nothing when the service holds no current token.
            GetAuthToken = tokenService.CurrentToken?.AuthToken

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return GetAuthToken

    End Function

    ''' <summary>
    ''' The process id is compared as a string against the preview pane instance ids.
    ''' </summary>
    Private Function CurrentProcessIsNotPreviewPaneInstance() As Boolean
        Dim pidGroup = My.AutomationSettings.HostApplication.GetInstancePIDs(HostApplication.InstanceOrigin.PreviewPane, 0)
        Return Not pidGroup.Contains(CStr(My.AutomationSettings.HostApplication.Process.Id))
    End Function


End Module
End Namespace
