namespace ElriZa.Robin.Consent
{
    using Facade;
    using Prism.Events;
    using System.Drawing;

    /// <summary>
    /// Holds the token, sign-in addresses and window settings the consent dialog needs.
    /// </summary>
    public interface IContext
    {
        /// <summary>
        /// Gets or sets the LeapToken.
        /// </summary>
        string LeapToken { get; set; }

        string AuthUri { get; set; }

        /// <summary>
        /// Kept apart from AuthUri, so a repeat sign-in can use a different address.
        /// </summary>
        string ReAuthenticationUri { get; set; }

        /// <summary>
        /// Gets or sets the WindowTitle.
        /// </summary>
        string WindowTitle { get; set; }

        /// <summary>
        /// Gets or sets the WindowIcon.
        /// </summary>
        Bitmap WindowIcon { get; set; }
    }
}
