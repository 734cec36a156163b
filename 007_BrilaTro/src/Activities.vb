Imports System.Xml.Serialization


' HostApplicationTypes is 002's (ElriZa.Services.Contracts.Enums)
''' <summary>
''' Values here and in AutoTimeActionType start at 1, so an unset field holds 0, which names no
''' member.
''' </summary>
Public Enum DateCompare
    DateIsEarlierThanComparer = 1
    DateIsLaterThanComparer = 2
    DateIsComperer = 3
End Enum
Public Enum AutoTimeActionType
    Create = 1
    View = 2
    Modify = 3
    Draft = 4
    Sent = 5
    Received = 6
End Enum
Public Enum AlertType
    MoveTasksAlert
    ObvoLioAlert
End Enum
