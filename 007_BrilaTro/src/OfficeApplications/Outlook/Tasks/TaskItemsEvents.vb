Namespace OfficeApplications.Outlook.Tasks
''' <summary>
''' Olk task events.
''' </summary>
Public Enum TaskItemsEvents
    ''' <summary>
    ''' ItemAdd is 0, so an unset value reads as an add.
    ''' </summary>
    ItemAdd = 0
    ItemChange = 1
End Enum
End Namespace
