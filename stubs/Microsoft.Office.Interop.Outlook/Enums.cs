// Stand-in for Outlook's interop enumerations (Microsoft.Office.Interop.Outlook), with Outlook's own numbers; only
// the members the parts name.
namespace Microsoft.Office.Interop.Outlook
{
    public enum OlItemType { olMailItem = 0, olAppointmentItem = 1, olContactItem = 2, olTaskItem = 3 }
    public enum OlObjectClass { olAppointment = 26, olContact = 40, olMail = 43, olTask = 48, olTaskRequest = 49, olExplorer = 34, olInspector = 35 }
    public enum OlBodyFormat { olFormatUnspecified = 0, olFormatPlain = 1, olFormatHTML = 2, olFormatRichText = 3 }
    public enum OlDefaultFolders
    {
        olFolderDeletedItems = 3, olFolderOutbox = 4, olFolderSentMail = 5, olFolderInbox = 6, olFolderCalendar = 9,
        olFolderContacts = 10, olFolderTasks = 13, olFolderDrafts = 16
    }
    public enum OlMailRecipientType { olOriginator = 0, olTo = 1, olCC = 2, olBCC = 3 }
    public enum OlTaskStatus { olTaskNotStarted = 0, olTaskInProgress = 1, olTaskComplete = 2, olTaskWaiting = 3, olTaskDeferred = 4 }
    public enum OlTaskDelegationState { olTaskNotDelegated = 0, olTaskDelegationUnknown = 1, olTaskDelegationAccepted = 2, olTaskDelegationDeclined = 3 }
    public enum OlTaskOwnership { olNewTask = 0, olDelegatedTask = 1, olOwnTask = 2 }
    public enum OlImportance { olImportanceNormal = 1, olImportanceHigh = 2 }
    public enum OlInspectorClose { olSave = 0, olDiscard = 1, olPromptForSave = 2 }
    public enum OlSaveAsType { olTemplate = 2, olMSG = 3 }
    public enum OlMeetingStatus { olMeeting = 1, olMeetingCanceled = 5 }
    public enum OlAttachmentType { olByValue = 1, olEmbeddeditem = 5 }
    public enum OlAddressEntryUserType { olExchangeUserAddressEntry = 0, olSmtpAddressEntry = 30 }
    public enum OlPane { olPreview = 3 }
    public enum OlBusyStatus { olFree = 0, olTentative = 1, olBusy = 2, olOutOfOffice = 3 }
    public enum OlRemoteStatus { olRemoteStatusNone = 0, olUnMarked = 1, olMarkedForDownload = 2 }
    public enum OlNavigationModuleType { olModuleCalendar = 1 }
    public enum OlCategoryColor { olCategoryColorNone = -1, olCategoryColorBlue = 8 }
    public enum OlCategoryShortcutKey { olCategoryShortcutKeyNone = 0, olCategoryShortcutKeyCtrlF11 = 11 }
}
