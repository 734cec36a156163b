/*
 * Caller-built input for the About window, carrying the window base members plus the IContext
 * values. The two integer limits have no matching Context property, so the module's map leaves
 * them behind when copying into the context.
 */
using Microsoft.Office.Interop.Outlook;
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.Settings
{
    public class SettingsInput : WindowInputBase, IContext
    {
        public string ApplicationTitle { get; set; }

        public string ProductVersion { get; set; }

        public string Copyright { get; set; }

        public string CompanyName { get; set; }

        public string WebAddress { get; set; }

      public string SourceApplication { get; set; }

      public bool ShowWordBookmark { get; set; }

      public NameSpace CurrentOutlookSession { get; set; }
      public object CurrentRDOSession { get; set; }

      public bool ShowEnableAutotimeForAttachmentOption { get; set; }

      public int MaxActivityPropertyTime { get; set; }

      public int PreviewMailAutotimeEntryMinSeconds { get; set; }
    }
}
