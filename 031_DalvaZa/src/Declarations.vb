''' <summary>
''' The add-in's open windows and items, each wrapped so its events reach BrilaTro; Startup creates the
''' lists and Shutdown clears them.
''' </summary>
Module Declarations
    Public g_oAppointmentCollection As List(Of Outlook2013Appointment)
    Public g_oEmailCollection As List(Of Outlook2013Email)
    Public g_oExplorerCollection As List(Of Outlook2013Explorer)
    Public g_oTaskCollection As List(Of Outlook2013Task)
End Module
