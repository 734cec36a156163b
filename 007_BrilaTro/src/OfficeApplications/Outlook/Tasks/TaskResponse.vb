' Response kinds with explicit values 0 to 3, listed out of numeric order.
Namespace OfficeApplications.Outlook.Tasks
Friend Enum TaskResponse
    olTaskAccept = 2
    olTaskAssign = 1
    olTaskDecline = 3
    olTaskSimple = 0
End Enum
End Namespace
