namespace Leap.Common.ApiClient.OAuth
{
    /// <summary>
    /// A token as it goes in an Authorization header: "{TokenType} {AccessToken}".
    /// </summary>
    public class OAuthToken
    {
        public string TokenType { get; set; }
        public string AccessToken { get; set; }
    }
}
