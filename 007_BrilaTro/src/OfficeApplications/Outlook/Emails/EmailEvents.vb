' Email and inspector events numbered implicitly from 0. Only None, SaveDraft, UpdateEmail and
' SaveNewTimeEntry carry Descriptions, and None's Description is Ready.
Imports System.ComponentModel

Namespace OfficeApplications.Outlook.Emails
Public Enum EmailEvents
    <Description("Ready")> None
    Forward
    Open
    Reply
    ReplyAll
    Send
    InspectorActivate
    InspectorClose
    InspectorDeactivate
    LaunchInspectorEmailAssignment
    LaunchInspectorEmailAssignmentWithTime
    LaunchInspectorContactDialog
    ShowEmailProperties
    CancelPrecedent
    SaveAndClosePrecedent
    InsertField
    Close
    ShareDocument
    <Description("Saving draft email ...")> SaveDraft
    SaveAndCloseDraft
    <Description("Updating email ...")> UpdateEmail
    ''' <summary>
    ''' This shares its Description with ExcelAutomationAction.SaveNewTimeEntry.
    ''' </summary>
    <Description("Saving new Time Entry ...")> SaveNewTimeEntry
    SendWithTimeEntry
    CancelDraft
    ToggleBillable
    SendToTeams
End Enum
End Namespace
