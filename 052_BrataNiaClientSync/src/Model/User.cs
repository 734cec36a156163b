/*
 * Plain holder for a username, a password and an access token.
 */
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Model
{
    // ReSharper disable once UnusedMember.Global
    public class User
    {
        public string Username { get; set; }
        public string Password { get; set; }
        public AccessToken Token { get; set; }
    }
}
