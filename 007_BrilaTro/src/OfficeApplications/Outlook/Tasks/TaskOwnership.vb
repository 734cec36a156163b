' Task ownership kinds numbered 0 to 2 in the order listed.
Namespace OfficeApplications.Outlook.Tasks
Friend Enum TaskOwnership
    olNewTask
    olDelegatedTask
    olOwnTask
End Enum
End Namespace
