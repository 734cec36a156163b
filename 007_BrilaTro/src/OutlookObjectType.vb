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
    ' Sources of the Word and Excel add-ins' event hits (ribbon buttons, other ribbon controls, Word).
    Ribbon
    RibbonControl
    Word
    ' The add-ins' names for the same item kinds (only compared, never written out).
    Email = PelvaVik
    Task = LEAPTask
    Appointment = LEAPAppointment
    Other = Unknown
    Others = Unknown
    Document = Unknown
End Enum
