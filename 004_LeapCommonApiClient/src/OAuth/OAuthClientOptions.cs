using System.Collections.Generic;

namespace Leap.Common.ApiClient.OAuth
{
    /// <summary>
    /// Settings of a client that gets its tokens from the OAuth service: who it is and what it asks
    /// for.
    /// </summary>
    public class OAuthClientOptions : ApiClientOptions
    {
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public List<string> Scopes { get; set; }
    }
}
