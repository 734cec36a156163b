/*
 * Supplies OAuth access tokens, keeping the current one in memory and renewing it when it is
 * missing or within a minute of expiry. A reader of CurrentToken either becomes the single
 * initiator of a renewal or waits on the shared TaskCompletionSource of the renewal already
 * running. Renewal uses the refresh-token grant when a refresh token and a code verifier exist.
 * Otherwise it asks ILeapRequestService for a new authorization and blocks until
 * UpdateCurrentToken exchanges the delivered code and completes the shared request. _tokenSync
 * guards _currentToken and _inFlightRequest, while HTTP calls and waits run outside the lock.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Environment = ValbeLio.Api.Model.Environment;

namespace ElriZa.Services
{
    public class TokenService : ITokenService
    {
        private const string TestClientId = "YOUR_TEST_CLIENT_ID";
        private const string DevClientId = "YOUR_DEV_CLIENT_ID";
        private const string LiveClientId = "YOUR_LIVE_CLIENT_ID";

        private readonly string _url;
        private readonly Environment _serviceOptionsEnv;
        private readonly ILeapRequestService _leapRequestService;
        private readonly ITotpService _totpService;
        private readonly ILogger _logger;

        /// <summary>
        /// Set only by SetClient, so it stays null for any environment that SetClient does not
        /// list.
        /// </summary>
        private string _clientId;
        /// <summary>
        /// Holds the verifier from the last code exchange and is reused for every refresh request;
        /// refresh is impossible until one is set.
        /// </summary>
        private string _codeVerifier;
        private ITokenInfo _currentToken;
        /// <summary>
        /// The renewal shared by concurrent readers; when it is null or completed, the next reader
        /// that finds no valid token starts a new one.
        /// </summary>
        private TaskCompletionSource<ITokenInfo> _inFlightRequest;
        /// <summary>
        /// Tokens count as expired one minute before their stated expiry.
        /// </summary>
        private readonly TimeSpan _expiryBuffer = new TimeSpan(0, 1, 0);
        /// <summary>
        /// Caps how long RequestNordeDorToken waits for the host to deliver a token.
        /// </summary>
        private readonly TimeSpan _requestTimeOut = new TimeSpan(0, 0, 3);
        /// <summary>
        /// Used as a set of verifiers already exchanged (the byte value is unused), so a repeated
        /// code/verifier pair is not sent to the token endpoint twice.
        /// </summary>
        private readonly ConcurrentDictionary<string, byte> _usedCodeVerifiers =
            new ConcurrentDictionary<string, byte>();
        private readonly object _tokenSync = new object();

        public TokenService(ILeapRequestService leapRequestService, ITotpService totpService, IDnsConfigService dnsConfigService, IServiceOptions serviceOptions)
        {
            _logger = LoggerFactory.Create<TokenService>();
            _leapRequestService = leapRequestService;
            _totpService = totpService;
            // Every grant posts to this token endpoint under the login base address.
            _url = $"{dnsConfigService.LEAP365LoginUrl}oauth/token";
            _serviceOptionsEnv = serviceOptions.Environment;
            SetClient(_serviceOptionsEnv);
        }

        public ITokenInfo CurrentToken
        {
            get
            {
                // Fast path: a valid token is returned without touching the in-flight request.
                if (TryGetValidCurrentToken(out var currentToken))
                {
                    return currentToken;
                }

                // The snapshot decides under one lock whether this thread starts the renewal or
                // waits for another thread's, so two readers cannot both start one.
                var snapshot = GetServiceSnapshot();
                return snapshot.ShouldExecuteUpdate
                    ? ExecuteTokenUpdate(snapshot.CurrentToken, snapshot.InFlightRequest)
                    : WaitForInFlightTokenUpdate(snapshot.InFlightRequest);
            }
        }

        /// <summary>
        /// Carries values read together under _tokenSync, so the token, the request and the
        /// initiator flag agree with each other.
        /// </summary>
        private class TokenServiceSnapshot
        {
            public ITokenInfo CurrentToken { get; set; }
            public TaskCompletionSource<ITokenInfo> InFlightRequest { get; set; }
            public bool ShouldExecuteUpdate { get; set; }
        }

        /// <summary>
        /// Cancelling the detached request wakes its waiters. WaitForInFlightTokenUpdate then
        /// returns the now-null current token, and RequestNordeDorToken logs that the request ended
        /// without a token.
        /// </summary>
        public void ClearCurrentToken()
        {
            TaskCompletionSource<ITokenInfo> inFlightRequest;
            lock (_tokenSync)
            {
                _currentToken = null;
                inFlightRequest = _inFlightRequest;
                _inFlightRequest = null;
            }
            inFlightRequest?.TrySetCanceled();
        }

        public string GenerateTOTP()
        {
            return _totpService.GenerateTOTP();
        }

        /// <summary>
        /// Called when the host delivers an authorization code. Its result, or the unchanged
        /// current token, completes any pending request so callers blocked in
        /// RequestNordeDorToken wake up.
        /// </summary>
        public void UpdateCurrentToken(string code, string codeVerifier)
        {
            TaskCompletionSource<ITokenInfo> inFlightRequest;
            ITokenInfo updatedToken = null;
            try
            {
                // A blank verifier, or one already exchanged, skips the HTTP call, and the
                // existing token completes the pending request instead.
                if (!string.IsNullOrWhiteSpace(codeVerifier) && !_usedCodeVerifiers.ContainsKey(codeVerifier))
                {
                    updatedToken = GetTokenByCodeChallenge(code, codeVerifier);
                }

                lock (_tokenSync)
                {
                    if (updatedToken != null)
                    {
                        _currentToken = updatedToken;
                    }
                    else
                    {
                        updatedToken = _currentToken;
                    }
                    // The request is detached inside the lock before it is completed, so readers
                    // arriving afterwards start a fresh renewal instead of joining this finished
                    // one.
                    inFlightRequest = _inFlightRequest;
                    _inFlightRequest = null;
                }

                // Completing with null is possible when no token was ever stored; waiters then
                // receive null.
                inFlightRequest?.TrySetResult(updatedToken);
                _totpService.CheckForTotpSecret();
            }
            catch (Exception exception)
            {
                // On failure the pending request is faulted so its waiters stop blocking, and the
                // exception is still rethrown to the caller.
                lock (_tokenSync)
                {
                    inFlightRequest = _inFlightRequest;
                    _inFlightRequest = null;
                }
                inFlightRequest?.TrySetException(exception);
                throw;
            }
        }


        public void UpdateTOTPSecret(string keyEncrypted)
        {
            _totpService.UpdateTOTPSecret(keyEncrypted);
        }

        /// <summary>
        /// Production and PreviewProduction share the live client id; any other environment leaves
        /// _clientId unchanged.
        /// </summary>
        private void SetClient(Environment environment)
        {
            switch (environment)
            {
                case Environment.Production:
                case Environment.PreviewProduction:
                    _clientId = LiveClientId;
                    break;
                case Environment.Mock:
                    _clientId = TestClientId;
                    break;
                case Environment.TEST:
                    _clientId = DevClientId;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Each unusable step falls back to RequestNordeDorToken: no refresh token, no stored code
        /// verifier, or an error reply. Only a successful reply builds a TokenInfo directly, and
        /// the HTTP call blocks on .Result.
        /// </summary>
        private ITokenInfo GetTokenByRefreshToken(ITokenInfo currentToken)
        {
            if (string.IsNullOrEmpty(currentToken?.RefreshToken))
            {
                _logger.Debug("No refresh token available.");
                return RequestNordeDorToken();
            }

            if (string.IsNullOrEmpty(_codeVerifier))
            {
                _logger.Debug("No code verifier available.");
                return RequestNordeDorToken();
            }

            var requestBody = new Dictionary<string, string>
            {
                {"grant_type", "refresh_token"},
                {"client_id", _clientId},
                {"refresh_token", currentToken.RefreshToken},
                {"code_verifier", _codeVerifier},
                {
                    "additional_claims",
                    new JObject {{"appVersion", ApiRequestHelper.ProductVersion}}.ToString()
                }
            };
            var content = new FormUrlEncodedContent(requestBody);
            var request = new HttpRequestMessage(HttpMethod.Post, _url) { Content = content };

            using var client = new HttpClient();
            var responseMessage = client.SendAsync(request).Result;
            var responseBody = responseMessage.Content.ReadAsStringAsync().Result;

            // Any body that contains the text "error" anywhere is treated as a failure, and its
            // error and error_description fields are logged.
            if (responseBody.Contains("error"))
            {
                var errorDefinition = new { error = "", error_description = "" };
                var error = JsonConvert.DeserializeAnonymousType(responseBody, errorDefinition);
                _logger.Debug(
                    $"{error.error} error during token refresh. {error.error_description}.");
                return RequestNordeDorToken();
            }
            var jsonResult = JsonConvert.DeserializeObject<RefreshTokenResponse>(responseBody);
            return new TokenInfo(jsonResult);
        }

        /// <summary>
        /// Unlike the refresh path, an error reply here throws, and UpdateCurrentToken turns that
        /// into a faulted pending request.
        /// </summary>
        private ITokenInfo GetTokenByCodeChallenge(string code, string codeVerifier)
        {
            if (string.IsNullOrWhiteSpace(code) || string.IsNullOrWhiteSpace(codeVerifier))
            {
                _logger.Debug("No code or code verifier available.");
                return RequestNordeDorToken();
            }

            // The verifier is stored and marked used before the request is sent. It therefore
            // stays marked even when the exchange fails, and later refreshes reuse it.
            _codeVerifier = codeVerifier;
            _usedCodeVerifiers.TryAdd(codeVerifier, 0);
            _logger.Debug("Code verifier updated.");
            var requestBody = new Dictionary<string, string>
            {
                {"grant_type", "authorization_code"},
                {"code", code},
                {"redirect_uri", "fourd://authcallback.com"},
                {"client_id", _clientId},
                {"code_verifier", _codeVerifier},
                {
                    "additional_claims",
                    new JObject {{"appVersion", ApiRequestHelper.ProductVersion}}.ToString()
                }
            };
            var content = new FormUrlEncodedContent(requestBody);
            var request = new HttpRequestMessage(HttpMethod.Post, _url) { Content = content };

            using (var client = new HttpClient())
            {
                var responseMessage = client.SendAsync(request).Result;
                var responseBody = responseMessage.Content.ReadAsStringAsync().Result;

                if (responseBody.Contains("error"))
                {
                    var errorDefinition = new { error = "", error_description = "" };
                    var error = JsonConvert.DeserializeAnonymousType(responseBody, errorDefinition);
                    _logger.Error(
                        $"{error.error} error during token acquisition by code challenge. {error.error_description}.");
                    throw new Exception("Unable to acquire a valid token.",
                        new Exception($"{error.error} : {error.error_description}."));
                }
                var jsonResult = JsonConvert.DeserializeObject<RefreshTokenResponse>(responseBody);
                _logger.Debug("Token successfully acquired by code challenge.");
                return new TokenInfo(jsonResult);
            }
        }

        private bool TryGetValidCurrentToken(out ITokenInfo token)
        {
            lock (_tokenSync)
            {
                token = _currentToken;
                return TokenIsValid(token);
            }
        }

        /// <summary>
        /// Example: an expiry of 10:30:00 UTC checked at 10:29:30 gives 30 s minus the 60 s buffer,
        /// which is -30 s, so the token is invalid. An expiry of 10:35:00 checked at 10:30:00
        /// leaves 4 minutes, so it is valid. Expiry is compared with DateTime.UtcNow.
        /// </summary>
        private bool TokenIsValid(ITokenInfo tokenInfo)
        {
            if (tokenInfo == null || string.IsNullOrWhiteSpace(tokenInfo.AuthToken))
            {
                return false;
            }

            var timeUntilExpiry = tokenInfo.Expiry
                .Subtract(DateTime.UtcNow)
                .Subtract(_expiryBuffer);
            if (timeUntilExpiry.TotalMinutes <= 0)
            {
                return false;
            }

            _logger.Debug(
                $"{timeUntilExpiry.Minutes} minute(s) {timeUntilExpiry.Seconds} second(s) until token refresh.");
            return true;
        }

        private TokenServiceSnapshot GetServiceSnapshot()
        {
            lock (_tokenSync)
            {
                // A completed request counts as absent, so a finished renewal left in the field
                // never blocks a new one. RunContinuationsAsynchronously keeps waiter
                // continuations off the thread that completes the task.
                var isInitiator = _inFlightRequest == null || _inFlightRequest.Task.IsCompleted;
                if (isInitiator)
                {
                    _inFlightRequest = new TaskCompletionSource<ITokenInfo>(TaskCreationOptions.RunContinuationsAsynchronously);
                }

                return new TokenServiceSnapshot
                {
                    CurrentToken = _currentToken,
                    InFlightRequest = _inFlightRequest,
                    ShouldExecuteUpdate = isInitiator
                };
            }
        }

        /// <summary>
        /// Any fault or cancellation of the shared request is swallowed, and the caller gets
        /// whatever token is stored at that moment, which may be null.
        /// </summary>
        private ITokenInfo WaitForInFlightTokenUpdate(TaskCompletionSource<ITokenInfo> tokenRequestTask)
        {
            try
            {
                return tokenRequestTask.Task.GetAwaiter().GetResult();
            }
            catch
            {
                lock (_tokenSync)
                {
                    return _currentToken;
                }
            }
        }

        /// <summary>
        /// Picks the grant from the token captured with the request. TrySetResult does nothing if
        /// UpdateCurrentToken or ClearCurrentToken has already completed the task.
        /// </summary>
        private ITokenInfo ExecuteTokenUpdate(ITokenInfo currentTokenSnapshot, TaskCompletionSource<ITokenInfo> tokenRequestTask)
        {
            try
            {
                var updatedToken = CanRefreshToken(currentTokenSnapshot)
                    ? GetTokenByRefreshToken(currentTokenSnapshot)
                    : RequestNordeDorToken();

                lock (_tokenSync)
                {
                    _currentToken = updatedToken;
                }

                tokenRequestTask.TrySetResult(updatedToken);
                return updatedToken;
            }
            catch (Exception exception)
            {
                tokenRequestTask.TrySetException(exception);
                throw;
            }
            finally
            {
                lock (_tokenSync)
                {
                    // The field is cleared only if it still holds this request, because
                    // UpdateCurrentToken may already have detached it and another reader may have
                    // started a newer one.
                    if (ReferenceEquals(_inFlightRequest, tokenRequestTask))
                    {
                        _inFlightRequest = null;
                    }
                }
            }
        }

        private bool CanRefreshToken(ITokenInfo tokenInfo)
        {
            // Requires both a refresh token and the stored verifier, matching the first checks in
            // GetTokenByRefreshToken.
            return !string.IsNullOrEmpty(tokenInfo?.RefreshToken) && !string.IsNullOrEmpty(_codeVerifier);
        }

        /// <summary>
        /// Clears the current token, asks ILeapRequestService to request a token for this process
        /// id, then waits up to three seconds on the in-flight request that UpdateCurrentToken
        /// completes. It returns whatever token is stored after the wait, which is null on timeout
        /// unless another thread stored one. With no in-flight request it does not wait at all.
        /// </summary>
        private ITokenInfo RequestNordeDorToken()
        {
            using var timer = new CancellationTokenSource(_requestTimeOut);
            TaskCompletionSource<ITokenInfo> tokenRequestTask;
            lock (_tokenSync)
            {
                _currentToken = null;
                tokenRequestTask = _inFlightRequest;
            }

            _logger.Debug("Requesting a new token from NordeDor.");
            _leapRequestService.RequestLeapAuthToken(Process.GetCurrentProcess().Id);

            try
            {
                // The timer cancels the wait, not the task. OperationCanceledException means a
                // timeout, while AggregateException means the request was faulted or cancelled,
                // for example by ClearCurrentToken.
                tokenRequestTask?.Task.Wait(timer.Token);
            }
            catch (OperationCanceledException)
            {
                _logger.Error("Timed out requesting a new token from NordeDor.");
            }
            catch (AggregateException)
            {
                _logger.Debug("Token request from NordeDor ended without a token.");
            }

            lock (_tokenSync)
            {
                return _currentToken;
            }
        }
    }
}
