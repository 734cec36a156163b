Imports BrilaTro.OfficeApplications.Outlook.Appointments
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports BrilaTro.OfficeApplications.Outlook.Tasks
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The ribbon actions the RenmeNiaRibbon callbacks call with only the host type: in Outlook each one
''' works on the window the user is in (the open item's inspector, else the explorer) and goes through
''' the same BrilaTro calls and ribbon actions as the item's own buttons.
''' </summary>
Partial Public NotInheritable Class InterfaceToUI

    ''' <summary>
    ''' The active window as a ribbon control, for the ribbon actions that read the control's context.
    ''' </summary>
    Private NotInheritable Class ActiveWindowControl
        Implements Microsoft.Office.Core.IRibbonControl

        Private ReadOnly m_oContext As Object

        Public Sub New()
            Dim oApplication As Outlook.Application = ThisAddIn.OutlookApplication
            m_oContext = If(CObj(oApplication.ActiveInspector), oApplication.ActiveExplorer)
        End Sub

        Public ReadOnly Property Id As String Implements Microsoft.Office.Core.IRibbonControl.Id
            Get
                Return "InterfaceToUI"
            End Get
        End Property

        Public ReadOnly Property Context As Object Implements Microsoft.Office.Core.IRibbonControl.Context
            Get
                Return m_oContext
            End Get
        End Property

        Public ReadOnly Property Tag As String Implements Microsoft.Office.Core.IRibbonControl.Tag
            Get
                Return String.Empty
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The item open in the active inspector, else the first item selected in the explorer.
    ''' </summary>
    Private Shared Function CurrentItem() As Object
        Dim oContext As Object = New ActiveWindowControl().Context
        If TypeOf oContext Is Outlook.Inspector Then Return oContext.CurrentItem
        If oContext IsNot Nothing AndAlso oContext.Selection.Count > 0 Then Return oContext.Selection.Item(1)
        Return Nothing
    End Function

    Public Shared Sub RibbonButtonSelectMatterContact(host As HostApplicationTypes)
        OutlookAppointment.ShowMatterContactsInDialog(CurrentItem())
    End Sub

    Public Shared Sub RibbonButtonSelectMatterContactMessage(host As HostApplicationTypes)
        OutlookEmail.EmailEvent(CurrentItem(), EmailEvents.LaunchInspectorContactDialog, False)
    End Sub

    ''' <summary>
    ''' Assigns the item to a matter with its time recorded.
    ''' </summary>
    Public Shared Sub RibbonButtonOpenTimeTab(host As HostApplicationTypes)
        Dim oItem As Object = CurrentItem()
        If TypeOf oItem Is Outlook.MailItem Then
            ThisAddIn.Ribbon.TabReadMessageGrpRenmeNia_btnAssignToMatter_Click(New ActiveWindowControl)
        ElseIf TypeOf oItem Is Outlook.AppointmentItem Then
            ThisAddIn.Ribbon.TabMeetingGrpRenmeNia_btnAssignToMatter_Click(New ActiveWindowControl)
        ElseIf TypeOf oItem Is Outlook.TaskItem Then
            ThisAddIn.Ribbon.buttonSaveToMatter_Click(New ActiveWindowControl)
        End If
    End Sub

    Public Shared Sub RibbonButtonChangeMatter(host As HostApplicationTypes)
        Dim oItem As Object = CurrentItem()
        If TypeOf oItem Is Outlook.MailItem Then
            ThisAddIn.Ribbon.TabReadMessageGrpRenmeNia_btnAssignToMatterByFilenumber_Click(New ActiveWindowControl)
        ElseIf TypeOf oItem Is Outlook.AppointmentItem Then
            ThisAddIn.Ribbon.TabMeetingGrpRenmeNia_btnAssignToMatter_Click(New ActiveWindowControl)
        ElseIf TypeOf oItem Is Outlook.TaskItem Then
            ThisAddIn.Ribbon.buttonChangeMatter_Click(New ActiveWindowControl)
        End If
    End Sub

    Public Shared Sub RibbonButtonRemoveFromMatter(host As HostApplicationTypes)
        Dim oItem As Object = CurrentItem()
        If TypeOf oItem Is Outlook.MailItem Then
            ThisAddIn.Ribbon.TabReadMessageGrpRenmeNia_btnRemoveFromMatter_Click(New ActiveWindowControl)
        ElseIf TypeOf oItem Is Outlook.AppointmentItem Then
            ThisAddIn.Ribbon.RemoveFromMatter(New ActiveWindowControl)
        ElseIf TypeOf oItem Is Outlook.TaskItem Then
            ThisAddIn.Ribbon.buttonRemoveFromMatter_Click(New ActiveWindowControl)
        End If
    End Sub

    Public Shared Sub RibbonButtonGoToMatter(host As HostApplicationTypes)
        Dim oItem As Object = CurrentItem()
        If TypeOf oItem Is Outlook.TaskItem Then
            OutlookTask.ShowTaskInMatter(oItem)
        Else
            OutlookEmail.GotoMatter(oItem)
        End If
    End Sub

    Public Shared Sub RibbonButtonAddTimeEntry(host As HostApplicationTypes)
        Dim oItem As Object = CurrentItem()
        If TypeOf oItem Is Outlook.MailItem Then
            OutlookEmail.AddNewTimeEntry(oItem)
        ElseIf TypeOf oItem Is Outlook.AppointmentItem Then
            OutlookAppointment.AddTimeEntry(oItem)
        ElseIf TypeOf oItem Is Outlook.TaskItem Then
            OutlookTask.TaskAddTimeEntry(oItem)
        End If
        ThisAddIn.ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' The group's dialog launcher: a time entry for the open item, whether it is a saved item
    ''' (read mail, appointment) or a new mail.
    ''' </summary>
    Public Shared Sub AddTimeEntryWithoutSelectedItem(isSavedItem As Boolean)
        RibbonButtonAddTimeEntry(HostApplicationTypes.MicrosoftOutlook)
    End Sub

    Public Shared Sub AddTimeEntry()
        RibbonButtonAddTimeEntry(HostApplicationTypes.MicrosoftOutlook)
    End Sub

    Public Shared Sub RibbonButtonVideoCall(host As HostApplicationTypes)
        OutlookAppointment.AddVideoAppointment(CurrentItem())
        ThisAddIn.ConfigureRibbon()
    End Sub

    Public Shared Sub RibbonButtonIsBillable(host As HostApplicationTypes)
        Dim oItem As Object = CurrentItem()
        If TypeOf oItem Is Outlook.MailItem Then
            OutlookEmail.ToggleBillable(oItem)
        ElseIf TypeOf oItem Is Outlook.AppointmentItem Then
            OutlookAppointment.ToggleBillable(oItem)
        ElseIf TypeOf oItem Is Outlook.TaskItem Then
            OutlookTask.ToggleBillable(oItem)
        End If
        ThisAddIn.ConfigureRibbon()
    End Sub

    Public Shared Sub RibbonButtonAddDueDate()
        OutlookTask.TaskSetDueDate(CurrentItem())
    End Sub

    Public Shared Sub RibbonButtonCreateDocumentFromTemplate(host As HostApplicationTypes)
        ThisAddIn.Ribbon.buttonTaskButtonNewDocument_Click(New ActiveWindowControl)
    End Sub

    ''' <summary>
    ''' Files the attachments selected in the active window in a matter.
    ''' </summary>
    Public Shared Sub RibbonButtonAssignAttachmentsToMatter(host As HostApplicationTypes)
        OutlookEmail.AssignAttachments(New ActiveWindowControl().Context?.AttachmentSelection)
    End Sub

End Class
