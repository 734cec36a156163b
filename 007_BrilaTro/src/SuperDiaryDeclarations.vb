''' <summary>
''' Friend constants naming custom item properties, all prefixed SD_, that tag items with matter,
''' task, appointment, firm, client, due date, precedent, delegation, time zone and sync details.
''' Two pairs share a value: PROPERTY_NAME_SD_CLIENT_ID and PROPERTY_NAME_SD_CLIENTID both hold
''' SD_ClientId, and the two NordeDor constants both hold SD_NordeDor. Changing one constant in a
''' pair without the other splits a single property into two names. OPEN_EXTENSIONS_SCHEMA is a MAPI
''' named-property address made of a property-set GUID, a name and a closing type tag. Any data
''' saved under an old name would no longer match after that name is edited.
''' </summary>
Module SuperDiaryDeclarations

    Friend Const PROPERTY_NAME_SD_MATTER_NO As String = "SD_MatterNo"
    Friend Const PROPERTY_NAME_SD_TASK_GUID As String = "SD_TodoGuid"
    Friend Const PROPERTY_NAME_SD_APPOINTMENT_GUID As String = "SD_AppointmentGuid"
    Friend Const PROPERTY_NAME_SD_MATTER_GUID As String = "SD_MatterId"
    Friend Const PROPERTY_NAME_SD_IS_REMOVED As String = "SD_IsRemoved"
    Friend Const PROPERTY_NAME_SD_FIRM_GUID As String = "SD_FirmGuid"
    Friend Const PROPERTY_NAME_SD_DUE_DATE As String = "SD_DueDate"
    Friend Const PROPERTY_NAME_SD_BEFORE_DELETE As String = "SD_BeforeDelete"
    Friend Const PROPERTY_NAME_SD_PRECEDENT_ID As String = "SD_PrecedentId"
    Friend Const PROPERTY_NAME_SD_IS_SAVEDTOMATTER As String = "SD_IsSavedToMatter"
    Friend Const PROPERTY_NAME_SD_IS_FROM_NORDEDOR As String = "SD_NordeDor"
    Friend Const PROPERTY_NAME_SD_CRITICAL_DATE_ID As String = "SD_CriticalDateId"
    Friend Const PROPERTY_NAME_SD_CLIENT_ID As String = "SD_ClientId"
    Friend Const PROPERTY_NAME_SD_ASSIGNED_TASK As String = "SD_IsAssignedTask"
    Friend Const PROPERTY_NAME_SD_TASK_DELEGATOR As String = "SD_TaskDelegator"
    Friend Const PROPERTY_NAME_SD_NOT_SYNCHED As String = "SD_NotSynched"

    'ICS - Inbox Connect Strategies (Appointments and Emails)
    Friend Const PROPERTY_NAME_SD_CALENDAR_NAME As String = "SD_CalendarName"
    ''' <summary>
    ''' This has the same value as PROPERTY_NAME_SD_IS_FROM_NORDEDOR, so both constants refer to
    ''' one property and must change together.
    ''' </summary>
    Friend Const PROPERTY_NAME_SD_NORDEDOR As String = "SD_NordeDor"
    Friend Const PROPERTY_NAME_SD_CLIENTID As String = "SD_ClientId"
    Friend Const PROPERTY_NAME_SD_TASKTIMEZONE As String = "SD_TaskTimeZone"

    Friend Const OPEN_EXTENSIONS_SCHEMA As String = "http://schemas.microsoft.com/mapi/string/{E550B918-9859-47B9-8095-97E4E72F1926}/IOpenTypedFacet.Leap_Todo_ExtendedProperties/0x0000001F"

End Module
