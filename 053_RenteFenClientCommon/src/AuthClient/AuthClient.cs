/*
 * Obtains OAuth tokens from the auth service over HTTP in three ways: a token for a user id, a
 * PKCE authorization-code exchange and a PKCE refresh. Each public method wraps a private fetch in
 * HttpRequestRetry.ExecuteAsync. Each fetch posts a form-encoded body to the token endpoint and
 * deserializes AuthResponse on a success status; any other status goes to ThrowErrorResponse.
 * ThrowErrorResponse turns every failure into an AuthApiException whose CanRetry flag the retry
 * predicate reads, so only transient statuses are attempted again.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using Leap.Common.ApiClient.OAuth;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using RenteFen.Client.Common.Utils;
using JsonSerializer = System.Text.Json.JsonSerializer;

namespace RenteFen.Client.Common.AuthClient;

public class AuthClient : IAuthClient
{
    private readonly OAuthClientOptions _options;
    private readonly HttpClient _http;
    private readonly log4net.ILog _log;

    public AuthClient(HttpClient client, IOptionsMonitor<OAuthClientOptions> options)
    {
        _log = log4net.LogManager.GetLogger("AuthClient");
        
        // The options are read once here, so a client id, secret or scopes changed later through
        // the monitor do not reach this instance.
        _options = options.CurrentValue;
        _http = client;
        // Every fetch builds an absolute URI from the same LeapAuthUrl, so requests do not rely on
        // this BaseAddress.
        _http.BaseAddress = new Uri(ElvoBexHelper.DnsEnvironment.LeapAuthUrl);
    }

    public async Task<AuthResponse> GetUserTokenAsync(GetAuthTokenRequest request, CancellationToken cancellationToken = default)
    {
        // With these settings a failing retryable call runs at most five times. The waits between
        // attempts are 1, 2, 4 and 5 seconds: 4 would double to 8 but MaxDelay caps it at 5. That
        // is about 12 seconds of waiting before the last AuthApiException is rethrown. Any other
        // exception type leaves the loop at once.
        return await HttpRequestRetry.ExecuteAsync(
            async () => {
                return await FetchUserTokenAsync(
                    request,
                    cancellationToken);
            },
            new RetryOptions {
                MaxAttempts = 5,
                InitialDelay = TimeSpan.FromSeconds(1),
                MaxDelay = TimeSpan.FromSeconds(5),
                BackoffMultiplier = 2.0,
                UseJitter = false
            },
            shouldRetry: authEx => authEx.CanRetry);
    }

    public async Task<AuthResponse> GetUserTokenAsync(Guid userId, CancellationToken cancellationToken = default)
    {
        // The GetAuthTokenRequest constructor throws ArgumentNullException for an empty user id or
        // a blank configured client id or secret, so no HTTP call is made in those cases.
        var request = new GetAuthTokenRequest(userId, _options.ClientId, _options.ClientSecret,
            _options.Scopes);
        return await GetUserTokenAsync(request, cancellationToken);
    }

    public async Task<AuthResponse> GetUserTokenPKCE(string authCode, string authCodeVerifier, string appVersion, CancellationToken cancellationToken = default)
    {
        return await HttpRequestRetry.ExecuteAsync(
            async () => {
                return await FetchTokenPKCEAsync(
                    authCode,
                    authCodeVerifier,
                    appVersion,
                    cancellationToken);
            },
            new RetryOptions {
                MaxAttempts = 5,
                InitialDelay = TimeSpan.FromSeconds(1),
                MaxDelay = TimeSpan.FromSeconds(5),
                BackoffMultiplier = 2.0,
                UseJitter = false
            },
            shouldRetry: authEx => authEx.CanRetry);
    }

    public async Task<AuthResponse> RefreshUserTokenPKCE(string refreshToken, string authCodeVerifier, CancellationToken cancellationToken = default)
    {
        return await HttpRequestRetry.ExecuteAsync(
            async () => {
                return await FetchRefreshTokenPKCEAsync(
                    refreshToken,
                    authCodeVerifier,
                    cancellationToken);
            },
            new RetryOptions {
                MaxAttempts = 5,
                InitialDelay = TimeSpan.FromSeconds(1),
                MaxDelay = TimeSpan.FromSeconds(5),
                BackoffMultiplier = 2.0,
                UseJitter = false
            },
            shouldRetry: authEx => authEx.CanRetry);
    }

    private async Task<AuthResponse> FetchUserTokenAsync(GetAuthTokenRequest request,
        CancellationToken cancellationToken = default)
    {
        // The user goes in the resource field as "userId:" followed by the GUID in its default
        // hyphenated form.
        var requestUri = ElvoBexHelper.DnsEnvironment.LeapAuthUrl + "token/token";

        var formContent = new FormUrlEncodedContent(new List<KeyValuePair<string, string>>
        {
            new KeyValuePair<string, string>("grant_type", "implicit"),
            new KeyValuePair<string, string>("resource", "userId:" + request.UserId),
            new KeyValuePair<string, string>("client_id", request.ClientId),
            new KeyValuePair<string, string>("scope", string.Join(" ", request.Scopes!)),
            new KeyValuePair<string, string>("device_id", LOP.Core.AppInfo.DeviceId)
        });

        using var requestMessage = new HttpRequestMessage
        {
            Method = HttpMethod.Post,
            RequestUri = new Uri(requestUri),
            Content = formContent
        };
        
        _log.Info($"Fetching auth token: {requestUri}");

        var responseMessage = await _http.SendAsync(requestMessage, cancellationToken);
        if (responseMessage.IsSuccessStatusCode)
        {
            var responseBody = await responseMessage.Content.ReadAsStringAsync();
            // The aliased System.Text.Json serializer is used, so the JsonPropertyName attributes
            // on AuthResponse map access_token and refresh_token. A malformed success body throws
            // JsonException, which is not retried.
            return JsonSerializer.Deserialize<AuthResponse>(responseBody)!;
        }

        // ThrowErrorResponse throws an AuthApiException on every path, so callers and the retry
        // loop see that exception rather than the generic one below.
        await ThrowErrorResponse(responseMessage, cancellationToken);
        throw new Exception($"{nameof(AuthClient)} Failed to fetch auth token for {request.UserId}");
    }
    
    private async Task<AuthResponse> FetchTokenPKCEAsync(string authCode, string authCodeVerifier, string appVersion, CancellationToken cancellationToken = default)
    {
        // The exchange sends the authorization code together with the PKCE code verifier that
        // pairs with the challenge used when the code was issued.
        var requestUri = ElvoBexHelper.DnsEnvironment.LeapAuthUrl + Constants.LeapOauthTokenEndpoint;

        var formContent = new FormUrlEncodedContent(new List<KeyValuePair<string, string>>
        {
            new KeyValuePair<string, string>("grant_type", "authorization_code"),
            new KeyValuePair<string, string>("client_id", Constants.Identity.ClientName),
            new KeyValuePair<string, string>("code", authCode),
            new KeyValuePair<string, string>("code_verifier", authCodeVerifier),
            new KeyValuePair<string, string>("redirect_uri", Constants.LoginService.RedirectUrl),
            new KeyValuePair<string, string>("challenge_method", "S256"),
            new KeyValuePair<string, string>("app_id", Constants.LoginService.ClientName),
            new KeyValuePair<string, string>("app_version", appVersion),
            new KeyValuePair<string, string>("device_id", LOP.Core.AppInfo.DeviceId),
            new KeyValuePair<string, string>("scope", "public full_access")
        });

        using var requestMessage = new HttpRequestMessage
        {
            Method = HttpMethod.Post,
            RequestUri = new Uri(requestUri),
            Content = formContent
        };

        _log.Info($"Fetching auth token: {requestUri}");

        var responseMessage = await _http.SendAsync(requestMessage, cancellationToken);
        if (responseMessage.IsSuccessStatusCode)
        {
            var responseBody = await responseMessage.Content.ReadAsStringAsync();
            return JsonSerializer.Deserialize<AuthResponse>(responseBody)!;
        }

        await ThrowErrorResponse(responseMessage, cancellationToken);
        throw new Exception($"{nameof(AuthClient)} Failed to fetch auth token for");
    }
    
    private async Task<AuthResponse> FetchRefreshTokenPKCEAsync(string refreshToken, string authCodeVerifier, CancellationToken cancellationToken = default)
    {
        var requestUri = ElvoBexHelper.DnsEnvironment.LeapAuthUrl + Constants.LeapOauthTokenEndpoint;

        var formContent = new FormUrlEncodedContent(new List<KeyValuePair<string, string>>
        {
            new KeyValuePair<string, string>("grant_type", "refresh_token"),
            new KeyValuePair<string, string>("client_id", Constants.Identity.ClientName),
            new KeyValuePair<string, string>("refresh_token", refreshToken),
            new KeyValuePair<string, string>("code_verifier", authCodeVerifier),
        });

        using var requestMessage = new HttpRequestMessage
        {
            Method = HttpMethod.Post,
            RequestUri = new Uri(requestUri),
            Content = formContent
        };

        _log.Info($"Fetching refresh token: {requestUri}");

        var responseMessage = await _http.SendAsync(requestMessage, cancellationToken);
        if (responseMessage.IsSuccessStatusCode)
        {
            var responseBody = await responseMessage.Content.ReadAsStringAsync();
            return JsonSerializer.Deserialize<AuthResponse>(responseBody)!;
        }

        await ThrowErrorResponse(responseMessage, cancellationToken);
        throw new Exception($"{nameof(AuthClient)} Failed to fetch refresh token");
    }

    /// <summary>
    /// canRetry is true only for 503, 502, 504, 408 and 429. A 400 or 401, for example, gives
    /// CanRetry false, and the retry loop then rethrows at once.
    /// </summary>
    private async Task ThrowErrorResponse(HttpResponseMessage responseMessage, CancellationToken cancellationToken)
    {
        var statusCode = responseMessage.StatusCode;
        var canRetry = statusCode == HttpStatusCode.ServiceUnavailable ||
                       statusCode == HttpStatusCode.BadGateway ||
                       statusCode == HttpStatusCode.GatewayTimeout ||
                       statusCode == HttpStatusCode.RequestTimeout ||
                       statusCode == (HttpStatusCode)429;

        try
        {
            var errorBody = await responseMessage.Content.ReadAsStringAsync();
            // An empty or whitespace-only body still yields an exception that carries the status
            // and the retry flag.
            if (string.IsNullOrWhiteSpace(errorBody))
            {
                throw new AuthApiException(statusCode, canRetry,
                    $"HTTP {statusCode}: No response body returned from auth service");
            }

            // JSON that parses but has no error field, such as {}, falls through to the message
            // that echoes the raw body.
            var errorResponse = JsonSerializer.Deserialize<AuthErrorResponse>(errorBody);
            if (errorResponse?.Error is not null)
            {
                throw new AuthApiException(statusCode, canRetry,
                    $"HTTP {statusCode}: {errorResponse.Error}. {errorResponse.ErrorDescription}");
            }

            throw new AuthApiException(statusCode, canRetry,
                $"HTTP {statusCode}: Failed to deserialize error response. Response: {errorBody}");
        }
        catch (System.Text.Json.JsonException jsonEx)
        {
            // A body that is not JSON, such as an HTML page, lands here and keeps the
            // JsonException as the inner exception.
            throw new AuthApiException(statusCode, canRetry,
                $"HTTP {statusCode}: Failed to deserialize error response", jsonEx);
        }
        catch (AuthApiException)
        {
            // Exceptions built in the try block pass through unchanged; without this clause the
            // general catch below would also match them and wrap them again as an unexpected
            // error.
            throw;
        }
        catch (Exception ex)
        {
            throw new AuthApiException(statusCode, canRetry,
                $"HTTP {statusCode}: Unexpected error: {ex.Message}", ex);
        }
    }
}
