' Holds the fixed strings and integers that the Outlook-handling code shares: find-comparison
' keywords, folder and status labels, keys of user-defined item properties, MAPI schema names read
' through a property accessor, Outlook enumeration values as plain integers, and a format string
' for a tag placed in message bodies. Nothing here runs or keeps state. Every member is a Friend
' constant, so it is visible only inside this assembly and its value is compiled into each caller.
' Changing a property key or the tag text means items saved earlier under the old text no longer
' match.
Namespace OfficeApplications.Outlook
Module OutlookDeclarations
    ''' <summary>
    ''' Find Criteria Comparisons for ContainsTable property of Collection Object
    ''' </summary>
    Friend Const CONTAINS As String = "CONTAINS"
    ''' <summary>
    ''' These two strings are the only comparison keywords declared here, so a caller picks one of
    ''' them to choose between a substring match and a prefix match.
    ''' </summary>
    Friend Const BEGINS_WITH As String = "BEGINS_WITH"

    ''' <summary>
    ''' Display labels that tell received matter-based mail from sent matter-based mail; the two
    ''' texts differ only in their opening words.
    ''' </summary>
    Friend Const RECEIVED_EMAIL_MATTER_BASED As String = "Received Mail - Matter Based"
    Friend Const SENT_MAIL_MATTER_BASED As String = "Sent Mail - Matter Based"

    ''' <summary>
    ''' These labels are in upper case, so a folder name as Outlook displays it, such as Sent Items,
    ''' matches only after it has been upper-cased.
    ''' </summary>
    Friend Const EMAIL_RECEIVED As String = "RECEIVED"
    Friend Const EMAIL_SENT As String = "SENT"
    Friend Const DESCRIPTION As String = "DESCRIPTION"
    Friend Const FILE_NUMBER As String = "FILE_NUMBER"
    Friend Const OUTLOOK_SENT_ITEMS As String = "SENT ITEMS"
    Friend Const OUTLOOK_DRAFTS As String = "DRAFTS"
    Friend Const OUTLOOK_INBOX As String = "INBOX"
    ''' <summary>
    ''' Mixed-case folder names for matter-linked mail and tasks, unlike the upper-case labels
    ''' above, so they are compared exactly as written.
    ''' </summary>
    Friend Const LEAP_SENT_ITEMS As String = "Outbound LEAP Matter Based Emails"
    Friend Const LEAP_INBOX As String = "Inbound LEAP Matter Based Emails"
    Friend Const LEAP_TASKS As String = "LEAP Tasks"
    ''' <summary>
    ''' This is only the start of a contacts folder name, so a test for such a folder has to look at
    ''' how the folder name begins rather than compare the whole name.
    ''' </summary>
    Friend Const LEAP_CONTACTS_FOLDER_PREFIX As String = "Matter #"

    '''<summary>
    '''Identifiers for Exchange Server Addresses
    '''</summary>
    Friend Const OUTLOOK_NO_DATE As Date = #1/1/4501#
    ''' <summary>
    ''' An address that begins with /O= is in Exchange X.500 distinguished-name form, and one that
    ''' begins with X400: is an X.400 address. The date constant just above is the value Outlook
    ''' reports for a date field that is not set, so it stands for "no date" and not a real day.
    ''' </summary>
    Friend Const X500_IDENTIFIER = "/O="
    Friend Const X400_IDENTIFIER = "X400:"

    '''<summary>
    '''Outlook Message Recipient Type Property Defaults
    '''</summary>
    Friend Const olTo As Integer = 1
    ''' <summary>
    ''' These values match Outlook's OlMailRecipientType, so they can be assigned to a Recipient's
    ''' Type as plain integers.
    ''' </summary>
    Friend Const olCC As Integer = 2
    Friend Const olBCC As Integer = 3

    '''<summary>
    '''Outlook Save As property defaults
    '''</summary>
    Friend Const olMSG As Integer = 3
    ''' <summary>
    ''' Plain integers meant for the format argument of an item's SaveAs call.
    ''' </summary>
    Friend Const olTemplate As Integer = 2
    Friend Const olText As Integer = 1
    Friend Const olSave As Integer = 0


    Friend Const LEAP_WORKING_DIRECTORY_DOESNT_EXIST As String = "Leap working directory does not exist"

    '''<summary>
    '''Leap Specific User Defined Property Defaults
    '''</summary>
    Friend Const PROPERTY_NAME_LEAP_AUTH_TOKEN As String = "LEAPAuthToken"
    ''' <summary>
    ''' Each value is the key of a user-defined property stored on an Outlook item. A property
    ''' written under one string is found again only by that exact string, so these values must not
    ''' change once items carry them.
    ''' </summary>
    Friend Const PROPERTY_NAME_FIRM_GUID As String = "LEAP Firm GUID"
    Friend Const PROPERTY_NAME_DOCUMENT_GUID As String = "LEAP Document GUID"
    Friend Const PROPERTY_NAME_MATTER_GUID As String = "LEAP Matter GUID"
    Friend Const PROPERTY_NAME_ORIGIN_DOCUMENT_GUID As String = "LEAP Origin Document GUID"
    Friend Const PROPERTY_NAME_OWNER_INSTANCE_GUID As String = "LEAP Instance"
    Friend Const PROPERTY_NAME_TIME_CREATED As String = "Time Created"

    Friend Const PROPERTY_NAME_CALLBACK As String = "LEAP CallBack"
    Friend Const PROPERTY_NAME_CRITICAL_DATE_ID As String = "LEAP Crtical Date ID"
    Friend Const PROPERTY_NAME_FOLDER_ID As String = "LEAP Folder Id"
    Friend Const PROPERTY_NAME_MATTER_BASED = "LEAP Matter Based Email"
    Friend Const PROPERTY_NAME_IS_RENAMED As String = "LEAP Is Renamed"
    Friend Const PROPERTY_NAME_VIEW_MODE As String = "LEAP View Mode"
    Friend Const PROPERTY_NAME_FRONT_END_CREATED As String = "LEAP Front End Created"
    Friend Const PROPERTY_NAME_FRONT_END_SAVED As String = "LEAP Saved to Front End"
    Friend Const PROPERTY_NAME_UPDATE_WARNING As String = "LEAP Update Warning"
    Friend Const PROPERTY_NAME_CARD_BASED As String = "LEAP Card Based Email"

    Friend Const PROPERTY_NAME_NAME As String = "LEAP Name"
    Friend Const PROPERTY_NAME_FILE_NUMBER As String = "LEAP Matter Number"
    Friend Const PROPERTY_NAME_LEAP_SOURCE As String = "LEAP Source"
    Friend Const PROPERTY_NAME_FORCE_RENAME = "LEAP Force Rename"
    Friend Const PROPERTY_NAME_MERGEFILE_PATH = "LEAP Mergefile Path"
    Friend Const PROPERTY_NAME_EXTERNAL_EMAIL As String = "LEAP External Email"
    Friend Const PROPERTY_NAME_MAILING_EMAIL As String = "LEAP Mailing Email"
    Friend Const PROPERTY_NAME_REPLY_FORWARD_EMAIL As String = "LEAP Reply or Forward"
    Friend Const PROPERTY_NAME_PRECEDENT As String = "LEAP Precedent"
    Friend Const PROPERTY_NAME_PRECEDENT_PATH As String = "LEAP Precedent Path"
    Friend Const PROPERTY_NAME_BEFORE_PASTE As String = "LEAP Before Paste"
    Friend Const PROPERTY_NAME_ALLOW_DEFAULT As String = "LEAP Allow Default Fields"

    ''' <summary>
    ''' Name of online video conference provider property
    ''' </summary>
    Friend Const PROPERTY_NAME_ONLINE_PROVIDER_ID As String = "Online video provider ID"

    ''' <summary>
    ''' Name of online video conference meeting ID property
    ''' </summary>
    Friend Const PROPERTY_NAME_ONLINE_MEETING_ID As String = "Online video meeting ID"

    ''' <summary>
    ''' Name of online video conference meeting ID provided by provider
    ''' </summary>
    Friend Const PROPERTY_NAME_ONLINE_PROVIDER_MEETING_ID As String = "Online video provider meeting ID"

    ''' <summary>
    ''' Outlook built-in properties
    ''' </summary>
    Friend Const PR_IN_REPLY_TO_ID_W = "http://schemas.microsoft.com/mapi/proptag/0x1042001F"
    ''' <summary>
    ''' These are MAPI property-tag names read through an item's PropertyAccessor, not user
    ''' properties. The last one names a property inside a set identified by a GUID rather than a
    ''' bare tag.
    ''' </summary>
    Friend Const PR_INTERNET_MESSAGE_ID_W = "http://schemas.microsoft.com/mapi/proptag/0x1035001F"
    Friend Const PR_SMTP_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
    Friend Const PR_LAST_MODIFIER_NAME_W = "http://schemas.microsoft.com/mapi/proptag/0x3FFA001F"
    Friend Const INTERNET_ACCOUNT_NAME_SCHEMA As String = "http://schemas.microsoft.com/mapi/id/{00062008-0000-0000-C000-000000000046}/8580001F"

    ''' <summary>
    ''' More user property keys, some written without spaces, so spelling and spacing must match
    ''' exactly when a property is read back.
    ''' </summary>
    Friend Const PROPERTY_NAME_NEWEMAIL_FLAG As String = "LEAPNewEmailFlag"
    Friend Const PROPERTY_NAME_DUE_DATE As String = "LEAPDueDate"
    Friend Const PROPERTY_NAME_CONVERSATION_ID As String = "Conversation ID"
    Friend Const PROPERTY_NAME_ACTIVE_TIME_FRAGMENTS As String = "Active Time Fragments List"
    Friend Const PROPERTY_NAME_ADVANCED_ACTIVITY_PROPERTIES As String = "Advanced Activity Properties JSON"
    Friend Const PROPERTY_NAME_ELAPSED_SECONDS As String = "ElapsedSeconds"
    Friend Const PROPERTY_NAME_DATE_OPENED As String = "Date Opened"
    Friend Const PROPERTY_NAME_IS_ONLINE_MEETING As String = "Is Online Meeting"
    Friend Const PROPERTY_ISDRAFT As String = "IsDraft"
    Friend Const PROPERTY_NAME_IS_BILLABLE As String = "LEAPIsBillable"
    Friend Const PROPERTY_NAME_IS_TIME_TRACKER_OVERRIDDEN As String = "LEAPIsTimeTrackerOverridden"
    Friend Const PROPERTY_NAME_CREATED_FROMEXPLORER = "Created From Explorer"
    Friend Const PROPERTY_NAME_LEAP_TASK_GUID As String = "LEAPTaskGUID"
    Friend Const PROPERTY_NAME_LEAP_MATTER_GLOBAL_ID As String = "LEAPMatterGlobalID"
    Friend Const PROPERTY_NAME_LEAP_MATTER_NUMBER As String = "LEAPMatterNo"
    Friend Const PROPERTY_NAME_OUTLOOK_PROFILE As String = "Outlook Profile"
    Friend Const PROPERTY_NAME_PARENT_ENTRY_ID As String = "LEAP Mail Parent Entry Id"
    Friend Const PROPERTY_NAME_DO_NOT_CONVERT As String = "LEAP Do Not Convert"
    Friend Const PROPERTY_NAME_DO_NOT_ASSIGN_TO_MATTER As String = "LEAP Do Not Assign to Matter"

    '''<summary>
    '''Default Value for Matter Based Module
    '''</summary>
    Friend Const MATTER_BASED_DO_NOTHING As Integer = 2
    ''' <summary>
    ''' Status labels that describe what state a mail item is in.
    ''' </summary>
    Friend Const EXISTING_MAIL_OBJECT As String = "Existing Mail Object"
    Friend Const EXTERNAL_MAIL_OBJECT As String = "External Mail Object"
    Friend Const NEW_MAIL_OBJECT_NOT_CREATED As String = "New Mail Object - Mail Object Not Created"
    Friend Const SENT_SUCCESSFULLY As String = "Sent Successfully"
    Friend Const NEW_RECEIVED_EMAIL As String = "New Received Email"
    Friend Const DRAFT_COPY As String = "Draft Copy"

    ''' <summary>
    ''' These flags are 1 and 0, and MATTER_BASED_DO_NOTHING, declared above with the value 2, is a
    ''' third value distinct from both.
    ''' </summary>
    Friend Const SET_MATTER_BASED_DETAIL As Integer = 1
    Friend Const REMOVE_MATTER_BASED_DETAIL As Integer = 0

    '''<summary>
    '''Outlook Constants group olObjectClass
    '''</summary>
    Friend Const olMail As Integer = 43
    ''' <summary>
    ''' olMail, olTask and olAppointment (43, 48, 26) match OlObjectClass and are compared with an
    ''' item's Class. olMailItem, olTaskItem and olAppointmentItem (0, 3, 1) match OlItemType and
    ''' are passed to CreateItem. Swapping them creates or tests the wrong kind of item.
    ''' </summary>
    Friend Const olMailItem As Integer = 0
    Friend Const olTask As Integer = 48
    Friend Const olTaskItem As Integer = 3
    Friend Const olAppointment As Integer = 26
    Friend Const olAppointmentItem As Integer = 1
    ''' <summary>
    ''' olFormatHTML matches OlBodyFormat for a BodyFormat setting, and the olFolder values match
    ''' OlDefaultFolders for GetDefaultFolder; for example, 6 returns the Inbox.
    ''' </summary>
    Friend Const olFormatHTML As Integer = 2
    Friend Const olFolderInbox As Integer = 6
    Friend Const olFolderSentMail As Integer = 5
    Friend Const olFolderCalendar As Integer = 9
    Friend Const olFolderTasks As Integer = 13
    Friend Const olFolderDeletedItems As Integer = 3
    Friend Const olFolderContacts As Integer = 10

    ''' <summary>
    ''' This matches OlInspectorClose and closes an item without saving changes. The tag format
    ''' below takes three String.Format arguments: values "a", "b" and "c" give text containing
    ''' |F:a|M:b|O:c| (Please do not delete). A value that contains a pipe character would blur the
    ''' field boundaries in that text.
    ''' </summary>
    Friend Const olDiscard As Integer = 1

    '''<summary>
    '''Custom Constant Terms for storing in Outlook Items in tags ie. email MSGBody
    '''</summary>
    Friend Const MSGBODY_AUTOROUTING_TAG As String = "LEAP Email Reference |F:{0}|M:{1}|O:{2}| (Please do not delete)"
End Module
End Namespace
