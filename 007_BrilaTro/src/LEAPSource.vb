''' <summary>
''' Origins a request can come from; Unknown, listed first, is 0 and the default.
''' </summary>
Public Enum LEAPSource
    Unknown
    NordeDor
    outToDo
    MergeLaunch
End Enum
