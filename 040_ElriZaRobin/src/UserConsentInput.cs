/*
 * Holds a token and two URIs passed as window input.
 */
using ElriZa.Robin.PrismCommon;

public class UserConsentInput : WindowInputBase
{
    public string LeapToken { get; set; }
    public string AuthUri { get; set; }
    public string ReAuthenticationUri { get; set; }
}
