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
    ' The add-ins' names for the same item kinds (only compared, never written out).
    Email = PelvaVik
    Task = LEAPTask
    Appointment = LEAPAppointment
    Other = Unknown
    Document = Unknown
End Enum
