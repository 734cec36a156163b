Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Reflection
Imports System.Resources
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports BrilaTro
Imports BrilaTro.Comparers
Imports BrilaTro.Models
Imports BrilaTro.Modules.Activities
Imports BrilaTro.Modules.Misc
Imports BrilaTro.Modules.Setting
Imports BrilaTro.Modules.Utility
Imports DalvaZa.My.Resources
Imports ElriZa.Services.Logging

Imports ElriZa.Services.Utils

<ComVisible(True)>
Partial Public Class RenmeNiaRibbon
    Implements Microsoft.Office.Core.IRibbonExtensibility

    ''' <summary>
    ''' These match Outlook's OlDefaultFolders values for the Calendar folder (9) and the Tasks
    ''' folder (13), so they can be passed wherever a default folder number is expected.
    ''' </summary>
    Private olFolderCalendar As Integer = 9
    Private olFolderTasks As Integer = 13
    Private m_oRibbon As Microsoft.Office.Core.IRibbonUI


#Region "Ribbon Extensibility"

    ''' <summary>
    ''' This is Nullable so that Nothing means the value has not been set yet, apart from a real
    ''' True or False.
    ''' </summary>
    Private _isSuperDiary? As Boolean = Nothing
    ''' <summary>
    ''' The logger is named after the class, so entries written from ribbon callbacks can be
    ''' told apart from those of other parts of the add-in.
    ''' </summary>
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("RenmeNiaRibbon")

#Region "IRibbonExtensibility Members"

    ''' <summary>
    ''' Office calls this once for each ribbon ID, when the first window of that type opens, and
    ''' keeps the XML it gets back for the rest of the session. A layout can't be swapped for
    ''' windows of a type that has already loaded. Later changes to labels or visibility must go
    ''' through get callbacks and the IRibbonUI kept by Ribbon_Load.
    ''' </summary>
    Public Function GetCustomUI(ribbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        Dim result = ""
        Try
            ' These are Outlook's fixed ribbon IDs for the main window and for the read mail,
            ' compose mail, task and appointment windows. A case only matches when the ID is
            ' spelled exactly as Office sends it.
            Select Case ribbonID
                Case "Microsoft.Outlook.Explorer"
                    result = Ribbon_Explorer
                Case "Microsoft.Outlook.Mail.Read"
                    result = Ribbon_ReadMail
                Case "Microsoft.Outlook.Mail.Compose"
                    result = Ribbon_NewMail
                Case "Microsoft.Outlook.Task"
                    result = Ribbon_Task
                Case "Microsoft.Outlook.Appointment"
                    result = Ribbon_Appointment
            End Select
        Catch ex As System.Exception
            ' The exception is logged and shown here rather than rethrown, because this method
            ' is called by Office through COM and nothing above it would handle the error.
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
        ' Any ID without a case, such as a contact or journal window, returns an empty string,
        ' and Office then shows no add-in controls in that window. A failure above also ends
        ' here with an empty string, so the window still opens.
        Return result
    End Function

    ''' <summary>
    ''' Office reaches this through the onLoad attribute of a layout, so its name and single
    ''' IRibbonUI parameter must match that attribute. The stored ribbon is the only handle for
    ''' Invalidate and InvalidateControl, and it stays Nothing until Office has loaded a layout.
    ''' </summary>
    Public Sub Ribbon_Load(ribbonUI As Microsoft.Office.Core.IRibbonUI)
        Me.m_oRibbon = ribbonUI
    End Sub


    ''' <summary>
    ''' This is Shared so that code without an instance of the ribbon can read the same resource
    ''' manager that the button labels use.
    ''' </summary>
    Public Shared Function GetResourceManager() As Global.System.Resources.ResourceManager
        Return My.Resources.Resources.ResourceManager
    End Function

    ''' <summary>
    ''' Gets the button label.
    ''' </summary>
    ''' <param name="buttonName">Name of the button.</param>   
    Private Function GetButtonLabel(buttonName As String, control As Microsoft.Office.Core.IRibbonControl) As String
        ' The culture is taken for Outlook as the host application. The default resource set
        ' is fetched as well, so GetResourceString is given both sets to look in.
        Dim currentUICulture = LanguageUtils.GetCurrentCultureInfo(HostApplicationTypes.MicrosoftOutlook)
        Dim resourceManager = GetResourceManager()
        Dim resourceSet As ResourceSet = LanguageUtils.GetResourceSet(resourceManager, currentUICulture)
        Dim resourceSetDefault = LanguageUtils.GetDefaultResourceSet(resourceManager)
        Return LanguageUtils.GetResourceString(buttonName, resourceSet, resourceSetDefault)
    End Function

#End Region

#End Region

    ''' <summary>
    ''' This has the same three states: Nothing until it is set, then True or False.
    ''' </summary>
    Private _isAppointmentBillableVisible? As Boolean = Nothing

#Region "Appointment tab"

#Region "RenmeNia Group"

    ''' <summary>
    ''' Event - Select matter/contact for the appointment
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabAppointment_grpRenmeNia_btnSelectMatterContact_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        ' Office finds every click handler in this class by the name in an onAction attribute,
        ' through COM, so each stays Public and keeps a single IRibbonControl parameter. Each
        ' body runs inside CorrelatedRibbonOnAction instead of being called directly, so every
        ' ribbon action goes through that one wrapper.
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonSelectMatterContact(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

#End Region

#Region "RenmeNia Menu - New Mail Message"

    ''' <summary>
    ''' Event - Select matter/contact for email message
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabNewMailMessageGrpRenmeNia_btnSelectMatterContact_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 ' The compose window uses the message form of select
                                                                 ' matter/contact, while the appointment tab uses
                                                                 ' RibbonButtonSelectMatterContact. Keep each window
                                                                 ' on its own variant.
                                                                 InterfaceToUI.RibbonButtonSelectMatterContactMessage(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

#End Region

#Region "RenmeNia Menu - Appointment"

    ''' <summary>
    ''' Event - Assign appointment(s) to a matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabAppointmentGrpRenmeNia_btnAssignToMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 ' On the appointment tab, assigning to a matter
                                                                 ' opens the time tab. It shares
                                                                 ' RibbonButtonOpenTimeTab with the read message time
                                                                 ' button and the task add to matter button, so
                                                                 ' changing that call affects all three.
                                                                 InterfaceToUI.RibbonButtonOpenTimeTab(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Add time entry for appointment
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddTimeEntry_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonAddTimeEntry(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Start a LEAP video call
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddVideoAppointment_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonVideoCall(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Change appointment's matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabAppointmentGrpRenmeNiaMnuReadMessage_btnChangeMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonChangeMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Remove email message from matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabAppointmentGrpRenmeNiaMnuReadMessage_btnRemoveFromMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 ' The appointment menu reuses the same change and
                                                                 ' remove actions as the mail and task tabs. Changing
                                                                 ' RibbonButtonRemoveFromMatter therefore affects
                                                                 ' every window type.
                                                                 InterfaceToUI.RibbonButtonRemoveFromMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

#End Region

#Region "RenmeNia Group Dialog Launcher (arrow)"

    ''' <summary>
    ''' Event - Call the timekeeping window using a different correlation id
    ''' </summary>
    Public Sub TabAppointment_grpRenmeNia_DialogLauncher_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 ' The appointment and read message launchers pass
                                                                 ' True and the new mail launcher passes False. A
                                                                 ' launcher added for another window should copy the
                                                                 ' value used by the window type it belongs to, not
                                                                 ' just the nearest handler.
                                                                 InterfaceToUI.AddTimeEntryWithoutSelectedItem(True)
                                                             End Sub)
    End Sub

#End Region

    ''' <summary>
    ''' Event - Changes if an appointment is billable or not
    ''' </summary>
    Public Sub TabAppointmentGrpRenmeNia_btnIsBillable_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 ' The billable buttons on the appointment, task,
                                                                 ' compose and read tabs all run the same
                                                                 ' RibbonButtonIsBillable call with Outlook as the
                                                                 ' host. None of them passes the control on, so the
                                                                 ' button pressed makes no difference to the call.
                                                                 InterfaceToUI.RibbonButtonIsBillable(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub
#End Region

#Region "Tab Mail (Home)"

#Region "RenmeNia Group"

    ''' <summary>
    ''' Event - Opens the RenmeNia options
    ''' </summary>
    Public Sub TabMail_grpRenmeNia_DialogLauncher_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        ' A parameterless lambda is used here, where other handlers use Sub(control). Visual
        ' Basic delegate relaxation lets it stand for the same delegate and drops the control
        ' argument, which this action does not need.
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl,
                                                   (Sub()
                                                        InterfaceToUI.LaunchSettings()
                                                    End Sub))
    End Sub

#End Region

#End Region

#Region "Tab Read message"

#Region "RenmeNia Group"

    ''' <summary>
    ''' Event - Call the timekeeping window using a different correlation id
    ''' </summary>
    Public Sub TabReadMessage_grpRenmeNia_DialogLauncher_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        ' This name differs from TabReadMessage_grpRenmeNia_DialogLauncherClick only by an
        ' underscore, yet this one opens a time entry and the other opens the settings. Which
        ' of the two a launcher runs depends only on the name written in the layout XML, so
        ' check that name before renaming or merging either handler.
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.AddTimeEntryWithoutSelectedItem(True)
                                                             End Sub)
    End Sub

#End Region

#Region "RenmeNia Menu - Read Message"

#End Region

#End Region

#Region "Tab Mail"

#Region "Group Edit Email Precendet"

    Public Sub TabNewMailMessage_grpLEAPEditEmailPrecedent_DialogLauncher_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        ' Empty handlers are kept because Office resolves callbacks by name. If a layout names
        ' a callback that does not exist, that control does nothing and Office may report a
        ' callback error.
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

#End Region

#Region "Tab New Mail Message"

#Region "RenmeNia Group"

    ''' <summary>
    ''' Event - Call the timekeeping window using a different correlation id
    ''' </summary>
    Public Sub TabNewMailMessage_grpRenmeNia_DialogLauncher_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        ' This name differs from TabNewMailMessage_grpRenmeNia_DialogLauncherClick only by
        ' an underscore. This one starts a time entry with False, while the other opens the
        ' settings dialog, so take care not to swap them in the layout.
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.AddTimeEntryWithoutSelectedItem(False)
                                                             End Sub)
    End Sub

#End Region

#End Region
    

#End Region

#Region "Task tab"

#Region "RenmeNia Group Dialog Launcher (arrow)"

    ''' <summary>
    ''' Event - Call the timekeeping window using a different correlation id
    ''' </summary>
    Public Sub grpRenmeNiaTask_DialogLauncher_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        ' This name differs from grpRenmeNiaTask_DialogLauncherClick only by an underscore.
        ' This one records time and the other opens the settings. Unlike the mail and
        ' appointment launchers, it calls AddTimeEntry with no arguments instead of
        ' AddTimeEntryWithoutSelectedItem.
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.AddTimeEntry()
                                                             End Sub)
    End Sub

#End Region

#End Region

#Region "Tab Reading Message"

#Region "Group RenmeNia"


    ''' <summary>
    ''' Event - Assign time to a matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabReadMessageGrpRenmeNia_btnTimeAssignToMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonOpenTimeTab(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Add time entry for email message
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabReadMessageGrpRenmeNia_btnAddTimeEntry_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonAddTimeEntry(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

#End Region

#Region "Group RenmeNia Menu - Read Message"

    ''' <summary>
    ''' Event - Change email message's matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabReadMessageGrpRenmeNiaMnuReadMessage_btnChangeMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonChangeMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Go to matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabReadMessageGrpRenmeNia_GoToMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 ' Go to matter on a read message and on a task both
                                                                 ' call RibbonButtonGoToMatter with Outlook as the
                                                                 ' host.
                                                                 InterfaceToUI.RibbonButtonGoToMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Remove email message from matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabReadMessageGrpRenmeNiaMnuReadMessage_btnRemoveFromMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonRemoveFromMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

#End Region

#End Region

#Region "Tab New Mail Message"

#Region "Group RenmeNia"


#End Region

#Region "Group RenmeNia Menu - New Mail Message"

    ''' <summary>
    ''' Event - Change email messages' matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabNewMailMessageGrpRenmeNiaMnuNewMailMessage_btnChangeMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonChangeMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Remove email message from matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabNewMailMessageGrpRenmeNiaMnuNewMailMessage_btnRemoveFromMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonRemoveFromMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

#End Region

#Region "Group RenmeNia Menu - Attachments"

    ''' <summary>
    ''' Event - Save email attachments to a matter in original format
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabNewMailMessageGrpRenmeNiaMnuAttachments_btnOriginalFormat_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Save email attachments to a matter in pdf format
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabNewMailMessageGrpRenmeNiaMnuAttachments_btnPDFFormat_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

#End Region

#Region "RenmeNia Group Dialog Launcher (arrow)"

#End Region

#End Region

#Region "Tab Mail"

#Region "Group RenmeNia"

    ''' <summary>
    ''' Event - Save email in RenmeNia
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabMailGrpRenmeNia_btnSaveToMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

#End Region

#End Region

#Region "Tasks module"

#Region "RenmeNia Group"

    ''' <summary>
    ''' Event - Add an LEAPLink to a task
    ''' </summary>
    Public Sub btnTask_AddLink_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl,
                                                   Sub()
                                                       ' NOTHING BY NOW
                                                   End Sub)
    End Sub

    ''' <summary>
    ''' Event - Add task(s) to a matter
    ''' </summary>
    Public Sub btnTask_MatterAdd_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonOpenTimeTab(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Go to matter
    ''' </summary>
    Public Sub btnTask_GoToMatter_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonGoToMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Change task's matter
    ''' </summary>
    Public Sub btnTask_MatterChange_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonChangeMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Remove selected task(s) from the matter
    ''' </summary>
    Public Sub btnTask_MatterRemove_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonRemoveFromMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Add a task due date
    ''' </summary>
    Public Sub btnTask_DueDate_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonAddDueDate()
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Add a time entry for a task
    ''' </summary>
    Public Sub btnTask_AddTimeEntry_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonAddTimeEntry(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Create a document using a RenmeNia template for a task
    ''' </summary>
    Public Sub btnTask_CreateDocument_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonCreateDocumentFromTemplate(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Changes if a task is billable or not
    ''' </summary>
    Public Sub btnTask_IsBillable_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonIsBillable(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

#End Region

#End Region

#Region "Launcher"

    ''' <summary>
    ''' Event - Opens the RenmeNia options
    ''' </summary>
    Public Sub TabReadMessage_grpRenmeNia_DialogLauncherClick(oControl As Microsoft.Office.Core.IRibbonControl)
        ' The read message, new mail, task, precedent and Home tab launchers all open the same
        ' settings dialog. Each has its own name so that each layout can point at its own
        ' callback.
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl,
                                                   Sub()
                                                       InterfaceToUI.LaunchSettings()
                                                   End Sub)
    End Sub

    ''' <summary>
    ''' Event - Opens the RenmeNia options
    ''' </summary>
    Public Sub TabNewMailMessage_grpRenmeNia_DialogLauncherClick(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl,
                                                   Sub()
                                                       InterfaceToUI.LaunchSettings()
                                                   End Sub)
    End Sub

    ''' <summary>
    ''' Event - Opens the RenmeNia options
    ''' </summary>
    Public Sub grpRenmeNiaTask_DialogLauncherClick(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl,
                                                   Sub()
                                                       InterfaceToUI.LaunchSettings()
                                                   End Sub)
    End Sub

#End Region


#Region "Save and close"

    ''' <summary>
    ''' Event - Save and close email as a template
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabNewMailMessageGrpLEAPEditEmailPrecedent_btnSaveClose_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Close email without saving
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabNewMailMessageGrpLEAPEditEmailPrecedent_btnClose_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

#End Region

#Region "Insert Field"

    ''' <summary>
    ''' Event - Add a template textbox to document
    ''' </summary>
    Public Sub TabNewMailMessageGrpLEAPEditEmailPrecedent_btnInsert_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Add a template textbox to document
    ''' </summary>
    Public Sub TabNewMailMessage_grpAdvancedFunctions_btnInsert_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

#End Region

#Region "Dialog launcher"

    ''' <summary>
    ''' Event - Opens the RenmeNia options
    ''' </summary>
    Public Sub TabNewMailMessage_grpLEAPEditEmailPrecedent_DialogLauncherClick(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl,
                                                   Sub()
                                                       InterfaceToUI.LaunchSettings()
                                                   End Sub)
    End Sub

#End Region

#Region "Toggle precedent field display"

    ''' <summary>
    ''' Event - Show/hide field display in the document
    ''' </summary>
    Public Sub TabNewMailMessageGrpLEAPEditEmailPrecedent_btnToggleFields_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Show/hide field display in the document
    ''' </summary>
    Public Sub TabNewMailMessage_grpAdvancedFunctions_btnToggleFields_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

#End Region

#Region "Attachments tab"

    ''' <summary>
    ''' Event - Assign email attachments to a matter
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub btnAttachments_AssignAttachments_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonAssignAttachmentsToMatter(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Save and rename selected attachment
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub btnContextMenuAttachments_SaveAndRenameSelectedAttachment_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Save all attachments
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub btnContextMenuAttachments_SaveAllAttachments_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Save selected attachment
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub btnContextMenuAttachments_SaveSelectedAttachment_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

#End Region

#Region "Email view tab"

    ''' <summary>
    ''' Event - Save email as an RenmeNia precedent and close window
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabNewMailMessageGrpRenmeNia_btnSaveAndClose_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Save email as an RenmeNia precedent
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TabNewMailMessageGrpRenmeNia_btnSaveEmail_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Changes if an email is billable
    ''' </summary>
    Public Sub TabNewMailMessageGrpRenmeNia_btnIsBillable_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonIsBillable(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Changes if an email is billable
    ''' </summary>
    Public Sub TabReadMessageGrpRenmeNia_btnIsBillable_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 InterfaceToUI.RibbonButtonIsBillable(HostApplicationTypes.MicrosoftOutlook)
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' Event - Changes if an email is sent with time recording
    ''' </summary>
    Public Sub TabNewMailMessageGrpRenmeNia_btnSendWithTimeRecording_Click(oControl As Microsoft.Office.Core.IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl, Sub(control)
                                                                 'Nothing to do in Outlook
                                                             End Sub)
    End Sub

#End Region
End Class
