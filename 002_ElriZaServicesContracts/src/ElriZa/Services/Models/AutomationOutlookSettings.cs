/*
 * Outlook automation switches and limits. Properties with an initializer start at that value, true
 * or the given number. The rest start false. A freshly built or partly deserialized object keeps
 * these defaults for any value it isn't given.
 */
namespace ElriZa.Services.Models
{
    public class AutomationOutlookSettings
    {
        /// <summary> Whether to clean up contacts at start </summary>
        public bool CleanContactsAtStartup { get; set; } = true;

        public bool AutoRouting { get; set; }

        public bool CleanMatterBasedCache { get; set; } = true;

        public bool CloseAssignedEmail { get; set; } = true;

        public bool MoveAssignedEmail { get; set; } = true;

        public bool CreateDocumentCompletesTask { get; set; }

        public bool MoveAssignedTask { get; set; }

        public bool UseOutlookAddressBook { get; set; } = true;

        public bool CreateMatterBasedFolder { get; set; }

        public bool OutlookDebugMode { get; set; }

        public bool IncludeClientNameInSubject { get; set; } = true;

        public bool AssignLeapCategoryToEmails { get; set; } = true;

        public bool SetCurrentDateToEmails { get; set; } = true;

        public bool EnableAutoTimeForAttachments { get; set; }

        public int MaxActivityPropertyTime { get; set; } = 360;

        public int PreviewMailAutotimeEntryMinSeconds { get; set; } = 10;
    }
}
