/*
 * Holds an access token, a refresh token and the access token's expiry, filled either from two
 * strings or from a refresh response.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using System;

namespace ElriZa.Services.Models
{
    public class TokenInfo : ITokenInfo
    {
        public string AuthToken { get; set; } = null!;

        public string RefreshToken { get; set; } = null!;

        public DateTime Expiry { get; set; }

        /// <summary>
        /// Callable only inside the class, and leaves every property at its default.
        /// </summary>
        private TokenInfo() { }

        public TokenInfo(string accessToken, string refreshToken)
        {
            AuthToken = accessToken;
            RefreshToken = refreshToken;
            // Expiry is derived from the access token itself through TokenUtils, not from any
            // separate value.
            Expiry = TokenUtils.GetTokenExpirationDate(accessToken);
        }

        public TokenInfo(RefreshTokenResponse response)
        {
            AuthToken = response.AccessToken;
            RefreshToken = response.RefreshToken;
            Expiry = TokenUtils.GetTokenExpirationDate(response.AccessToken);
        }
    }
}
