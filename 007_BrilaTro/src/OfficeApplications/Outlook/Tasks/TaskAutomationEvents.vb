Namespace OfficeApplications.Outlook.Tasks
''' <summary>
''' Values are explicit from 0 to 4, so a new event needs 5.
''' </summary>
Public Enum TaskAutomationEvents
    ''' <summary>
    ''' task open event.
    ''' </summary>
    Open = 0
    ''' <summary>
    ''' Task delete event.
    ''' </summary>
    Delete = 1
    ''' <summary>
    ''' Task complete event
    ''' </summary>
    Complete = 2
    ''' <summary>
    ''' Task refresh event
    ''' </summary>
    Refresh = 3
    ''' <summary>
    ''' Task un complete event
    ''' </summary>
    UnComplete = 4
End Enum
End Namespace
