/*
 * Destination of the module's SettingsInput map, holding the About details, the source application
 * name, an Outlook session, a second session object and two display flags, all settable so the map
 * can fill them.
 */
using Microsoft.Office.Interop.Outlook;

namespace ElriZa.Robin.Settings
{
    public class Context : IContext
    {
        public string ApplicationTitle { get; set; }
        public string ProductVersion { get; set; }
        public string Copyright { get; set; }
        public string CompanyName { get; set; }
        public string WebAddress { get; set; }
        public string SourceApplication { get; set; }
        public NameSpace CurrentOutlookSession { get; set; }
        public object CurrentRDOSession { get; set; }
        public bool ShowWordBookmark { get; set; }
        public bool ShowEnableAutotimeForAttachmentOption { get; set; }
    }
}
