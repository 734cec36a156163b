''' <summary>
''' Hit kinds start at 1, and [event] is bracketed because Event is a VB keyword; ActionHandlerType
''' defaults to Unknown at 0.
''' </summary>
Friend Enum GoogleHitTypes
    [event] = 1
    timing = 2
End Enum
Public Enum ActionHandlerType
    Unknown = 0
    NordeDor = 1
End Enum
