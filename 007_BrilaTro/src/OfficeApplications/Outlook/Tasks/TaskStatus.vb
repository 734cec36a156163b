' Task statuses numbered 0 to 4; Complete and Deferred carry no Description.
Imports System.ComponentModel

Namespace OfficeApplications.Outlook.Tasks
Friend Enum TaskStatus
    <Description("Not Started")> NotStarted
    <Description("In Progress")> InProgress
    Complete
    <Description("Waiting on someone else")> Waiting
    Deferred
End Enum
End Namespace
