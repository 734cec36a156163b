' Kinds of information asked about an email; IsMatterBased comes first and so is 0, which means a
' default value selects it rather than no choice at all.
Namespace OfficeApplications.Outlook.Emails
Public Enum EmailInformationType
    IsMatterBased
    MatterNumber
    ExternalMessage
    IsPrecedent
    HasEmailBeenOpenedFromFileSystem
    GetAssignMatterButtonLabel
    GetEmailMatterGlobalGUID
    GetEmailGuid
    FieldCodesVisible
    AllowDefaultFields
    EmailInViewMode
    EmailSource
    IsBillable
    IsTimeRecordedMatter
    IsTimeTrackerOverridden
    CanBeModified
End Enum
End Namespace
