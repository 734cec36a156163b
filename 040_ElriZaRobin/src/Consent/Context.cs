/*
 * Holds the consent window's settings (token, auth and re-authentication addresses, title and
 * icon) behind IContext so the container can share one instance.
 */
using System.Drawing;

namespace ElriZa.Robin.Consent
{
    public class Context : IContext
    {
        public string LeapToken { get; set; }
        public string AuthUri { get; set; }
        public string ReAuthenticationUri { get; set; }
        public string WindowTitle { get; set; }
        public Bitmap WindowIcon { get; set; }
    }
}
