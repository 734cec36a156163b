/*
 * Holds the caller's firm, user and staff ids with the access token and TOTP that ValueService
 * passes on every engine call.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace ElriZa.Core.Models
{
    public class UserInfo : IUserInfo
    {
        public Guid FirmId { get; set; }
        public Guid UserId { get; set; }
        public Guid StaffId { get; set; }
        public string CountryCode { get; set; }
        public string AccessToken { get; set; }
        public string TOTP { get; set; }
    }
}
