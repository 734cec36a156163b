''' <summary>
''' Server region values; Unknown is the zero default of an unset variable.
''' </summary>
Public Enum WordbillServerLocation
    Unknown
    AU
    UK
    US
End Enum
