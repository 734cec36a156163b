Friend Enum GoogleEventCategory
    Word_Button_Click = 1
    Outlook_Button_Click = 2
    Excel_Button_Click = 3
    Unknown_Button_Click = 4
End Enum
Friend Enum GoogleActionCategory
    Word_Action = 1
    Outlook_Action = 2
    Excel_Action = 3
    Unknown_Action = 4
End Enum
Friend Enum GoogleHitTypes
    ''' <summary>
    ''' Brackets let the keyword Event serve as a member name.
    ''' </summary>
    [event] = 1
    timing = 2
End Enum
Public Enum ActionHandlerType
    Unknown = 0
    NordeDor = 1
End Enum
