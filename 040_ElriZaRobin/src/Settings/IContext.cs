namespace ElriZa.Robin.Settings
{
    using Microsoft.Office.Interop.Outlook;

    public interface IContext
    {
        string ApplicationTitle { get; set; }

        string ProductVersion { get; set; }

        string Copyright { get; set; }

        string CompanyName { get; set; }

        string WebAddress { get; set; }

        string SourceApplication { get; set; }

        /// <summary>
        /// The Outlook interop NameSpace for the current session.
        /// </summary>
        NameSpace CurrentOutlookSession { get; set; }

        /// <summary>
        /// Typed as object, unlike the Outlook NameSpace above it.
        /// </summary>
        object CurrentRDOSession { get; set; }

        /// <summary>
        /// Gets or sets the ShowWordBookmark.
        /// </summary>
        bool ShowWordBookmark { get; set; }

        bool ShowEnableAutotimeForAttachmentOption { get; set; }
    }
}
