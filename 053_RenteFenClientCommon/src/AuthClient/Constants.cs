namespace RenteFen.Client.Common.AuthClient;

/// <summary>
/// Names and paths of the OAuth (PKCE) sign-in: the token endpoint under the auth URL and the
/// client names the sign-in service knows this program by.
/// </summary>
internal static class Constants
{
    public const string LeapOauthTokenEndpoint = "oauth/token";

    public static class Identity
    {
        public const string ClientName = "renteFen.client";
    }

    public static class LoginService
    {
        public const string ClientName = "renteFen.frontView";
        public const string RedirectUrl = "http://127.0.0.1/signin-callback";
    }
}
