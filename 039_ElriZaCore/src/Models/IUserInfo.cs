/*
 * Read-only identity of the caller: firm, user and staff GUIDs, country code, access token and
 * TOTP value.
 */
using System;

namespace ElriZa.Core.Models
{
    public interface IUserInfo
    {
        Guid FirmId { get; }
        Guid UserId { get; }
        Guid StaffId { get; }
        string CountryCode { get; }
        string AccessToken { get; }
        string TOTP { get; }
    }
}
