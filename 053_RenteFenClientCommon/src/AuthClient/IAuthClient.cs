/*
 * Declares token operations: fetching a user token by user id or by a prepared request, exchanging
 * a PKCE authorization code, and refreshing with a refresh token and code verifier.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace RenteFen.Client.Common.AuthClient;

public interface IAuthClient
{
    Task<AuthResponse> GetUserTokenAsync(Guid userId, CancellationToken cancellationToken = default);

    Task<AuthResponse> GetUserTokenAsync(
        GetAuthTokenRequest request,
        CancellationToken cancellationToken = default);

    Task<AuthResponse> GetUserTokenPKCE(string authCode, string authCodeVerifier, string appVersion, CancellationToken cancellationToken = default);
    Task<AuthResponse> RefreshUserTokenPKCE(string refreshToken, string authCodeVerifier, CancellationToken cancellationToken = default);
}
