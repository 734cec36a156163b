Imports System.ComponentModel

Namespace OfficeApplications.Outlook.Tasks
Friend Enum TaskXMLActions
    ''' <summary>
    ''' Update Task
    ''' </summary>
    UpdateTask
    ''' <summary>
    ''' Remove task
    ''' </summary>
    RemoveTask
    ''' <summary>
    ''' Open Matter and then select task in Documents Pane
    ''' </summary>
    <Description("Open_Matter_Select_Task")> OpenMatterSelectTask
    ''' <summary>
    ''' ElriZaActions.SaveNewTimeEntry shares this Description. UpdateTask and RemoveTask
    ''' have none.
    ''' </summary>
    <Description("Save_New_Time_Entry")> SaveNewTimeEntry
End Enum
End Namespace
