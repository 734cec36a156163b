' Busy states numbered implicitly 0 to 4 in the order listed.
Namespace OfficeApplications.Outlook
Friend Enum olBusyStatus
    olFree
    olTentative
    olBusy
    olOutOfOffice
    olWorkingElsewhere
End Enum
End Namespace
