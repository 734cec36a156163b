' Task delegation states with display Descriptions; olTaskNotDelegated is set to 0 and the other
' members follow as 1, 2 and 3.
Imports System.ComponentModel

Namespace OfficeApplications.Outlook.Tasks
Friend Enum TaskDelegationState
    <Description("Not Delegated")>
    olTaskNotDelegated = 0
    <Description("Unknown")>
    olTaskDelegationUnknown
    <Description("Accepted")>
    olTaskDelegationAccepted
    <Description("Declined")>
    olTaskDelegationDeclined
End Enum
End Namespace
