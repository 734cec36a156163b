/*
 * Caller-supplied consent settings; the consent module's mapper copies these same-named members
 * onto the shared Context when the consent window is built.
 */
using ElriZa.Services;
using Newtonsoft.Json;
using System.Drawing;

namespace ElriZa.Robin.Consent
{
    public class UserConsentInput
    {
        public string LeapToken { get; set; }
        public string AuthUri { get; set; }
        public string ReAuthenticationUri { get; set; }
        public string WindowTitle { get; set; }
        public Bitmap WindowIcon { get; set; }
    }
}
