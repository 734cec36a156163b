/*
 * Wraps a raw JWT with its refresh token, reading the id, the expiry and the firmId and userId
 * claims once at construction.
 */
using System;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;

namespace RenteFen.Client.Common.AuthClient;

public class AuthToken
{
    public AuthToken(string rawToken, string refreshToken = "")
    {
        if (string.IsNullOrWhiteSpace(rawToken))
        {
            throw new ArgumentNullException(nameof(rawToken));            
        }

        RawToken = rawToken;
        RefreshToken = refreshToken;
        // ReadJwtToken only parses and does not validate the signature; a malformed token throws
        // here.
        SecurityToken = _jwtTokenHandler.ReadJwtToken(rawToken);
        Jti = SecurityToken.Id;
        ValidTo = SecurityToken.ValidTo;
        
        var firmIdStr = SecurityToken.Claims.FirstOrDefault(c => c.Type == "firmId")?.Value;
        var userIdStr = SecurityToken.Claims.FirstOrDefault(c => c.Type == "userId")?.Value;

        // A missing claim leaves FirmId or UserId null, while a value that is not a GUID makes
        // Guid.Parse throw FormatException.
        if (!string.IsNullOrWhiteSpace(firmIdStr))
        {
            FirmId = Guid.Parse(firmIdStr);
        }

        if (!string.IsNullOrWhiteSpace(userIdStr))
        {
            UserId = Guid.Parse(userIdStr);
        }
    }

    private static readonly JwtSecurityTokenHandler _jwtTokenHandler = new();

    public Guid? FirmId { get; set; }
    public Guid? UserId { get; set; }
    
    public string Jti { get; }
    public DateTime ValidTo { get; }
    public string RawToken { get; }
    public string RefreshToken { get; }
    private JwtSecurityToken SecurityToken { get; }

    /// <summary>
    /// Returns true if the token is going to expire in 30 seconds
    /// </summary>
    public bool IsExpiring()
    {
        // ValidTo is UTC, so it is compared with UtcNow. With ValidTo at 12:00:00 this returns
        // true from 11:59:30 on, and it is always true for a token without exp, whose ValidTo is
        // DateTime.MinValue.
        return SecurityToken.ValidTo.AddSeconds(-30) <= DateTime.UtcNow;
    }
}
