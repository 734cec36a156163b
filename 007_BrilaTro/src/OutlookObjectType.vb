''' <summary>
''' Unknown follows OutlookExplorer = 4, so it takes 5, and 0 matches no member.
''' </summary>
Public Enum OutlookObjectType
    PelvaVik = 1
    LEAPTask = 2
    LEAPAppointment = 3
    OutlookExplorer = 4
    Unknown
    UniversalCheckAvailability
    UniversalContactExport
End Enum
