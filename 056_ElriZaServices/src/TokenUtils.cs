/*
 * Decodes a JWT payload with JwtSecurityTokenHandler.ReadJwtToken and returns claim values as
 * strings. Named helpers wrap GetTokenFieldValue for single claims, and the expiry helpers turn
 * the "exp" seconds into UTC times.
 */
using System;
using System.IdentityModel.Tokens.Jwt;
using System.Collections.Generic;
using System.Linq;

public static class TokenUtils
{
    public static string GetTokenFieldValue(string key, string token)
    {
        var value = string.Empty;

        if (!string.IsNullOrEmpty(key) && !string.IsNullOrEmpty(token))
        {
            // A missing claim gives a default pair with a null Value, which becomes an empty
            // string; a malformed token throws from ReadJwtToken.
            value = new JwtSecurityTokenHandler().ReadJwtToken(token).Payload.Where(x => x.Key == key).FirstOrDefault().Value?.ToString() ?? string.Empty;
        }
        return value;
    }

    public static Dictionary<string, string> GetTokenFields(string[] keys, string token)
    {
        var fields = new Dictionary<string, string>();

        if (keys != null && !string.IsNullOrEmpty(token))
        {
            foreach (string key in keys)
            {
                // The token is parsed again for each key. Keys with missing or empty values are
                // left out, and a key repeated in keys makes Add throw.
                string value = new JwtSecurityTokenHandler().ReadJwtToken(token).Payload.Where(x => x.Key == key).FirstOrDefault().Value?.ToString();
                if (!string.IsNullOrEmpty(value))
                {
                    fields.Add(key, value);
                }
            }
        }
        return fields;
    }

    public static string GetTokenFirmId(string token)
    {
        return GetTokenFieldValue("firmId", token);
    }

    public static string GetTokenStaffId(string token)
    {
        return GetTokenFieldValue("staffId", token);
    }

    public static string GetTokenCountryCode(string token)
    {
        return GetTokenFieldValue("countryCode", token);
    }

    public static string GetTokenEnvironment(string token)
    {
        return GetTokenFieldValue("environment", token);
    }

    public static string GetTokenRegion(this string token)
    {
        return GetTokenFieldValue("region", token);
    }

    public static string GetTokenExpiration(string token)
    {
        return GetTokenFieldValue("exp", token);
    }

    /// <summary>
    /// Unix epoch in UTC, the base that "exp" seconds count from.
    /// </summary>
    private static readonly DateTime _EPOCH = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

    public static DateTime GetTokenExpirationDate(string token)
    {
        var secsStr = GetTokenExpiration(token);
        // Without an "exp" claim, the current local time is returned.
        if (string.IsNullOrEmpty(secsStr)) {
            return DateTime.Now;
        }

        var secs = long.Parse(secsStr);
        // For example, "exp" = "60" gives one minute past the epoch. A non-numeric value throws
        // from long.Parse.
        return _EPOCH.AddSeconds(secs);
    }

    public static bool HasExpired(string token)
    {
        var secsStr = GetTokenExpiration(token);
        if (string.IsNullOrEmpty(secsStr)) {
            // A token with no "exp" claim counts as expired.
            return true;
        }

        var secs = long.Parse(secsStr);
        // A token whose expiry falls within the next minute already counts as expired.
        return _EPOCH.AddSeconds(secs) < DateTime.UtcNow.AddMinutes(1.0);
    }

    public static string GetTokenUserId(string token)
    {
        return GetTokenFieldValue("userId", token);
    }

    public static string GetTokenJTI(string token)
    {
        return GetTokenFieldValue("jti", token);
    }

    public static string GetTokenAud(string token)
    {
        return GetTokenFieldValue("aud", token);
    }

    public static string GetRenraRiaEnvironmentCode(this string authToken)
    {
        var countryCode = TokenUtils.GetTokenCountryCode(authToken);
        // The country code claim is compared with the NZ enum value's hash code as a string; for
        // an int-based enum that is its numeric value.
        if (countryCode.Equals(ElriZa.Services.Contracts.Enums.CountryCode.NZ.GetHashCode().ToString()))
        {
            return "NZ";
        }

        // Any other country falls back to the region claim, upper-cased; a missing region gives an
        // empty string.
        return TokenUtils.GetTokenRegion(authToken).ToUpper();
    }

}
