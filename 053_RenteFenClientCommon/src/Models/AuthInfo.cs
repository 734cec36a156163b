/*
 * Authentication state for one user, built either from a freshly issued JWT plus refresh token or
 * from the XML that SessionTracker decrypts from last.auth. The token constructor takes the user
 * id and expiry from the token's claims, while the XML constructor restores saved values.
 * IsExpiring compares the stored UTC expiry with the current UTC time.
 */
using BrataNia.Common.Xml;
using System;
using System.IdentityModel.Tokens.Jwt;
using System.Xml.Linq;
using Microsoft.IdentityModel.Tokens;

namespace RenteFen.Client.Common.Models;

public class AuthInfo
{
    public Guid UserId { get; set; }
    public string Token { get; set; }
    public string RefreshToken { get; set; }
    public string AuthCodeVerifier { get; set; } 
    public DateTime ExpiresAt { get; set; }
    
    public AuthInfo(string token, string refreshToken, string authCodeVerifier)
    {
        if (string.IsNullOrWhiteSpace(token))
        {
            throw new ArgumentException(nameof(token));
        }
        if (string.IsNullOrWhiteSpace(refreshToken))
        {
            throw new ArgumentException(nameof(refreshToken));
        }
        var handler = new JwtSecurityToken(token);
        // The payload indexer throws if the userId claim is absent, and Guid.Parse throws if the
        // claim is not a GUID string; the token is only decoded here, not validated.
        UserId = Guid.Parse((string)handler.Payload["userId"]);
        Token = token;
        RefreshToken = refreshToken;
        AuthCodeVerifier = authCodeVerifier;
        if (!handler.Payload.Expiration.HasValue)
            throw new SecurityTokenNoExpirationException();
        ExpiresAt = FromUnixTime(handler.Payload.Expiration.Value);
    }

    public AuthInfo(XElement xml)
    {
        this.UserId = xml.Get<Guid>("UserId");
        this.Token = xml.GetOptional<string>("Token");
        this.RefreshToken = xml.GetOptional<string>("RefreshToken");
        this.AuthCodeVerifier = xml.GetOptional<string>("AuthCodeVerifier");
        this.ExpiresAt = xml.Get<DateTime>("ExpiresAt").ToUniversalTime();
    }
    
    /// <summary>
    /// True when the expiry falls inside the buffer: with the default of 1, a token expiring in 30
    /// seconds counts as expiring, and 0 means already expired.
    /// </summary>
    public bool IsExpiring(int bufferInMinutes = 1)
    {
        return ExpiresAt < DateTime.UtcNow.AddMinutes(bufferInMinutes);
    }

    private static DateTime FromUnixTime(long unixTime)
    {
        return new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(unixTime);
    }
}
