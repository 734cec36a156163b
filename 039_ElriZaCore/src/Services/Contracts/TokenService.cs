/*
 * Extension methods that parse a JWT string with JwtSecurityTokenHandler on every call and return
 * one claim's value, normalising the country code and giving an empty string for a missing
 * environment or region.
 */
using System.Linq;
using System.Security.Claims;
using System.IdentityModel.Tokens.Jwt;

namespace ElriZa.Core.Services.Contracts
{
    public static class TokenService
    {
        private static Claim GetClaimFromToken(this string token, string claimType)
        {
            var jwtToken = new JwtSecurityTokenHandler().ReadJwtToken(token);
            return jwtToken.Claims.FirstOrDefault(claim => claim.Type == claimType);
        }

        public static string GetCountryCodeFromToken(this string token)
        {
            var countryCodeFromToken = token.GetClaimFromToken("countryCode");
            // Enum.TryParse is case-sensitive here and also accepts numbers: "UK" gives "uk", "uk"
            // or an unlisted code gives null, and "1" parses to UK.
            if (countryCodeFromToken != null && System.Enum.TryParse(countryCodeFromToken.Value, out CountryCode countryCode))
                return countryCode.ToString().ToLower();
            return null;
        }

        public static string GetEnvironmentFromToken(this string token)
        {
            var claim = token.GetClaimFromToken("environment");
            return claim?.Value ?? string.Empty;
        }

        public static string GetRegionFromToken(this string token)
        {
            var claim = token.GetClaimFromToken("region");
            return claim?.Value ?? string.Empty;
        }

        private enum CountryCode { AU, UK, US, CA, IE, NZ }
    }
}
