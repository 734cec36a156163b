/*
 * Reads the firm, user and staff ids and the country code from an access token through TokenUtils
 * when the object is built, and exposes them as read-only properties.
 */
using ElriZa.Core.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using System;

namespace ElriZa.Services
{
    public class UserInfoFromToken : IUserInfo
    {
        private readonly ILogger _logger;

        public UserInfoFromToken(string accessToken)
        {
            _logger = LoggerFactory.Create<UserInfoFromToken>();
            try
            {
                // AccessToken is set first, so it keeps its value through any later failure.
                AccessToken = accessToken;

                var firmId = TokenUtils.GetTokenFirmId(accessToken);
                if (!string.IsNullOrEmpty(firmId))
                {
                    // new Guid throws FormatException for text that is not a GUID, and the catch
                    // below handles that.
                    FirmId = new Guid(firmId);
                }

                var userId = TokenUtils.GetTokenUserId(accessToken);
                if (!string.IsNullOrEmpty(userId))
                {
                    UserId = new Guid(userId);
                }

                var staffId = TokenUtils.GetTokenStaffId(accessToken);
                if (!string.IsNullOrEmpty(staffId))
                {
                    StaffId = new Guid(staffId);
                }

                var countryCode = TokenUtils.GetTokenCountryCode(accessToken);
                if (countryCode != null)
                {
                    CountryCode = countryCode;
                }
            }
            catch (Exception exception)
            {
                // Any failure resets all three ids to Guid.Empty, including ones already parsed;
                // CountryCode keeps a value only if it was read before the failure.
                _logger.Error(exception);
                FirmId = Guid.Empty;
                UserId = Guid.Empty;
                StaffId = Guid.Empty;
            }
        }

        public Guid FirmId { get; }

        public Guid UserId { get; }

        public Guid StaffId { get; }

        public string AccessToken { get; }
        public string CountryCode { get; }
        public string TOTP { get; set; }
    }
}
