Namespace OfficeApplications.Outlook.Tasks
''' <summary>
''' Outlook Task events to be listened.
''' </summary>
Public Enum OutlookTaskEvents
    ''' <summary>
    ''' Numbering starts at 1, so an unset value of 0 matches no event.
    ''' </summary>
    TaskOpen = 1
    TaskClose = 2
    TaskWrite = 3
    InspectorClose = 4
    PropertyChange = 5
    TaskSend = 6
    TaskBeforeDelete = 7
End Enum
End Namespace
