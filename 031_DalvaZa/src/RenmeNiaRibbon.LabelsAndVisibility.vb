#Region "Imports"

Imports BrilaTro.Public
Imports BrilaTro.Public.ConfigurationSettings

Imports BrilaTro.Public.Debug
Imports BrilaTro.Public.Registry
Imports BrilaTro.Public.Logging


Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Runtime.CompilerServices

Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms

Imports BrilaTro

Imports BrilaTro.OfficeApplications.Outlook.Emails

Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports VB = Microsoft.VisualBasic
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.Library.Utilities
Imports ElriZa.Services.Utils
Imports ElriZa.Services.DI

#End Region

Partial Public Class RenmeNiaRibbon
    Implements Microsoft.Office.Core.IRibbonExtensibility

#Region "Labels"

    ''' <summary>
    ''' Each label callback passes a key made from its own name with the GetLabel suffix swapped for
    ''' Label. A renamed callback needs its key changed to match.
    ''' </summary>
    Public Function btnContextMenuAttachments_SaveAllAttachments_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnContextMenuAttachments_SaveAllAttachments_Label", control)
    End Function

    Public Function btnContextMenuAttachments_SaveAndRenameSelectedAttachment_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnContextMenuAttachments_SaveAndRenameSelectedAttachment_Label", control)
    End Function

    Public Function TabMailGrpRenmeNia_btnSaveToMatter_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabMailGrpRenmeNia_btnSaveToMatter_Label", control)
    End Function

    Public Function TabAppointmentGrpRenmeNia_btnAssignToMatter_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabAppointmentGrpRenmeNia_btnAssignToMatter_Label", control)
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnChangeMatter_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabAppointmentGrpRenmeNiaMnuReadMessage_btnChangeMatter_Label", control)
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnRemoveFromMatter_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabAppointmentGrpRenmeNiaMnuReadMessage_btnRemoveFromMatter_Label", control)
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddTimeEntry_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddTimeEntry_Label", control)
    End Function

    Public Function TabAppointment_grpRenmeNia_btnSelectMatterContact_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabAppointment_grpRenmeNia_btnSelectMatterContact_Label", control)
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttendee_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttendee_Label", control)
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnSubscriberAttendee_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabAppointmentGrpRenmeNiaMnuReadMessage_btnSubscriberAttendee_Label", control)
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttachments_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttachments_Label", control)
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddVideoAppointment_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddVideoAppointment_Label", control)
    End Function

    Public Function grpAppointment_Teams_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("grpAppointment_Teams_Label", control)
    End Function

    Public Function btnAppointment_TeamsSendDocument_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnAppointment_TeamsSendDocument_Label", control)
    End Function

    Public Function btnTask_MatterAdd_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_MatterAdd_Label", control)
    End Function

    Public Function btnTask_GoToMatter_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_GoToMatter_Label", control)
    End Function

    Public Function btnTask_MatterChange_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_MatterChange_Label", control)
    End Function

    Public Function btnTask_MatterRemove_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_MatterRemove_Label", control)
    End Function

    Public Function btnTask_DueDate_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_DueDate_Label", control)
    End Function

    Public Function btnTask_AddTimeEntry_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_AddTimeEntry_Label", control)
    End Function

    Public Function btnTask_CreateDocument_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_CreateDocument_Label", control)
    End Function

    Public Function btnTask_AddAssignee_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_AddAssignee_Label", control)
    End Function

    Public Function btnTask_btnSubscriberAttendee_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_btnSubscriberAttendee_Label", control)
    End Function

    Public Function btnTask_Attachments_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_Attachments_Label", control)
    End Function

    Public Function btnTask_AddLink_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_AddLink_Label", control)
    End Function

    Public Function grpTask_Teams_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("grpTask_Teams_Label", control)
    End Function

    Public Function btnTask_TeamsSendDocument_GetLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return GetButtonLabel("btnTask_TeamsSendDocument_Label", control)
    End Function

#End Region

#Region "Appointment"


#Region "Appointment group"

    Public Function TabAppointment_grpRenmeNia_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' The whole appointment group is hidden while the add-in is inactive.
        If Not ThisAddIn.AddinActive Then
            Return False
        End If
        Return True
    End Function
    Public Function TabAppointment_grpRenmeNia_btnSelectMatterContact_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Selecting a matter contact only makes sense once the appointment is linked to a matter.
        Return Appointments.OutlookAppointment.IsAppointmentMatterBased(oControl.Context.CurrentItem)
    End Function

#Region "Appointment Message Menu Item"
    ''' <summary>
    ''' Menu bar visible method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabAppointmentGrpRenmeNia_mnuReadMessage_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return Appointments.OutlookAppointment.IsAppointmentMatterBased(oControl.Context.CurrentItem)
    End Function

    ''' <summary>
    ''' Add new Video Appointment Menubar visible method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddVideoAppointment_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Returns False for every item, so this button never shows even though it has a label
        ' callback.
        Return False
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAddTimeEntry_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Both conditions must hold: the appointment is matter based and time entry is allowed.
        Return Appointments.OutlookAppointment.IsAppointmentMatterBased(oControl.Context.CurrentItem) AndAlso AddTimeEntryVisible()
    End Function
#End Region
    Public Function TabAppointmentGrpRenmeNia_btnAssignToMatter_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' This is the opposite of the matter-based menu, so assign shows only for appointments
        ' that are not yet linked.
        Return Not IsAppointmentMatterBased(oControl)
    End Function

    Public Function TabAppointment_grpRenmeNia_DialogLauncher_GetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' The dialog launcher only appears in debug mode.
        Return PublicDebug.InDebugMode
    End Function

#End Region

#Region "Attendees Group functions"

    Public Function GroupAttendees_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' A Superdiary item hides the attendees group while it is still new. Every other item
        ' always shows it.
        If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(oControl.Context.CurrentItem) Then
            Return Not Appointments.OutlookAppointment.IsNewAppointment(oControl.Context.CurrentItem)
        Else
            Return True
        End If
    End Function

#End Region

#Region "MenuBar Attendees"

    ''' <summary>
    ''' This function is used to Show or hide the Attendees of the Appointment Menu bars
    ''' </summary>
    ''' <param name="oControl">Control item</param>
    ''' <returns>Boolean value</returns>
    ''' <remarks></remarks>
    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttendee_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Returns False for every item, so the attendee button never shows.
        Return False
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttachments_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Superdiary items use their own matter check. All other appointments use the regular one.
        If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(oControl.Context.CurrentItem) Then
            Return Appointments.OutlookAppointment.IsSuperdiaryAppontmentMatterBased(oControl.Context.CurrentItem)
        Else
            Return Appointments.OutlookAppointment.IsAppointmentMatterBased(oControl.Context.CurrentItem)
        End If
    End Function

    ''' <summary>
    ''' This function is used to Show or hide the Subscribers of the Appointment Menu bars
    ''' </summary>
    ''' <param name="oControl">Control item</param>
    ''' <returns>Boolean value</returns>
    ''' <remarks></remarks>
    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnSubscriberAttendee_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Returns False for every item, so the subscriber attendee button never shows.
        Return False
    End Function

    Public Function TabAppointmentGrpRenmeNia_btnIsBillable_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' The appointment value is worked out again for the current item on every call.
        Return IsAppointmentBillableVisible(oControl)

    End Function

#End Region

    Public Function grpAppointment_Teams_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Depends only on the Teams setting and does not check AddinActive.
        Return Appointments.OutlookAppointment.IsTeamsEnabled
    End Function

#End Region

#Region "Email Group functions"

    Public Function TabNewMailMessage_grpAdvancedFunctions_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' The advanced functions group shows only for matter-based emails that pass the group
        ' visibility check.
        Return IsEmailMatterBased(oControl)
    End Function
    Public Function TabNewMailMessage_grpRenmeNiaEmailControl_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return EmailControlVisible(oControl)
    End Function


    ''' <summary>
    ''' ToolBar SaveEmailToEmaiil group visible
    ''' </summary>
    ''' <param name="Control">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabMail_grpRenmeNia_GetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean

        ' Stays False when the add-in is inactive.
        Dim ImAddInActive As Boolean = False

        'Check for the Add Inactive
        If ThisAddIn.AddinActive Then
            ' The group is hidden for items in the Outbox and whenever the add-in is inactive.
            ImAddInActive = Not BrilaTro.OfficeApplications.Outlook.Outlook.IsOutboxFolder(Control.Context)
        End If

        Return ImAddInActive
    End Function


    ''' <summary>
    ''' ToolBar AssignedToMatter group visible
    ''' </summary>
    ''' <param name="Control">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabMailGrpRenmeNia_btnAssignedToMatter_GetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean


        Dim _bMatterBased As Boolean = False

        ' With one selection exactly one of this button and the save-to-matter button shows. With
        ' several selected only save-to-matter shows, and on an error this stays False so only
        ' save-to-matter shows.
        Try
            'Check if more than one email is selected
            If Control.Context.Selection.Count > 1 Then Return False

            _bMatterBased = OutlookEmail.IsExplorerSelectedItemMatterBased()

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return _bMatterBased
    End Function

    ''' <summary>
    ''' ToolBar SaveEmailToEmaiil group visible
    ''' </summary>
    ''' <param name="Control">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabMailGrpRenmeNia_btnSaveToMatterGetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Dim _bNotMatterBased As Boolean = True

        ' Mirror of the assigned-to-matter check. The default is True, so an exception while
        ' reading the selection leaves the save button visible.
        Try
            'Check if more than one email is selected
            If Control.Context.Selection.Count > 1 Then Return True

            _bNotMatterBased = Not OutlookEmail.IsExplorerSelectedItemMatterBased()

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try


        Return _bNotMatterBased
    End Function

#Region "Menu Read Email"

    ''' <summary>
    ''' Return always true on call 
    ''' </summary>
    ''' <param name="Control">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabReadMessage_grpRenmeNia_DialogLauncher_GetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Shown for every read message, with no add-in or matter check.
        Return True
    End Function

    ''' <summary>
    ''' Return always true on call 
    ''' </summary>
    ''' <param name="Control">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessage_grpRenmeNia_DialogLauncher_GetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Shown for every new message, with no add-in or matter check.
        Return True
    End Function

    ''' <summary>
    ''' when external email is open(Received email from other domain), LEAP ribbon will be  
    ''' disabled else enabled
    ''' </summary>
    ''' <param name="oControl">Control item</param>
    ''' <returns>Boolean value</returns>
    ''' <remarks>Disable LEAP Ribbon for Received email from other domain </remarks>
    Public Function TabReadMessage_grpRenmeNia_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        'Check for the Add Inactive
        If ThisAddIn.AddinActive Then
            ' Received external messages hide the whole group even though the add-in is active.
            Return Not OutlookEmail.IsExternalMessage(oControl.Context.CurrentItem)
        Else
            ' AddinActive is False on this branch, so this always returns False.
            Return ThisAddIn.AddinActive
        End If

    End Function


    ''' <summary>
    ''' ToolBar ChangeMatter group visible
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNia_btnSelectMatterContact_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsEmailMatterBased(oControl)
    End Function


    ''' <summary>
    ''' ToolBar Assign message to Matter visible method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabReadMessageGrpRenmeNia_btnAssignToMatter_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Because IsEmailMatterBased is False when the add-in is inactive, this returns True then
        ' as well.
        Return Not IsEmailMatterBased(oControl)
    End Function
    ''' <summary>
    ''' ToolBar Assign message to Matter enable method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the Enable property</returns>
    ''' <remarks></remarks>
    Public Function TabReadMessageGrpRenmeNia_btnAssignToMatter_GetEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Visibility and Enabled are split here. The button can appear for an unlinked email yet
        ' stay disabled if that email cannot be modified.
        Return CanEmailBeModified(oControl)
    End Function

    ''' <summary>
    ''' MenuBar  Tab Billalbe visible method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabReadMessageGrpRenmeNia_btnTimeAssignToMatter_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Auto time hides this button for every email, linked or not, and the matter check below
        ' is not reached.
        If [Public].PublicInformation.AutoTimeEnabled Then
            Return False
        Else
            Return Not IsEmailMatterBased(oControl)
        End If
    End Function

    ''' <summary>
    '''  ToolBar Assign message to Matter enable method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the Enable property</returns>
    ''' <remarks></remarks>
    Public Function TabReadMessageGrpRenmeNia_btnTimeAssignToMatter_GetEnabled(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return CanEmailBeModified(oControl)
    End Function

    ''' <summary>
    ''' ToolBar ChangeMatter group visible
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabReadMessageGrpRenmeNiaMnuReadMessage_btnChangeMatter_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Change and Remove are gated only by group visibility, not by the email being matter
        ' based. The read-message menu that holds them requires the matter link.
        Return IsEmailGroupVisible(oControl)
    End Function

    ''' <summary>
    ''' ToolBar RemoveFromMatter group visible
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabReadMessageGrpRenmeNiaMnuReadMessage_btnRemoveFromMatter_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsEmailGroupVisible(oControl)
    End Function

#End Region

    Public Function TabNewMailMessage_grpRenmeNia_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Shown for emails that are not matter based, and hidden when the add-in is inactive. The
        ' matter-based menu below covers the opposite case.
        If Not ThisAddIn.AddinActive Then Return False
        Return Not IsEmailMatterBased(oControl)
    End Function

    ''' <summary>
    ''' ToolBar MatterSelectClear/Matter group visible
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNia_btnAssignToMatter_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return Not IsEmailMatterBased(oControl)
    End Function

    ''' <summary>
    ''' MenuBar  Tab email visible method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNia_mnuNewMailMessage_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsEmailMatterBased(oControl)
    End Function

    ''' <summary>
    ''' MenuBar ChangeMatter group visible
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNiaMnuNewMailMessage_btnChangeMatter_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsEmailGroupVisible(oControl)
    End Function

    ''' <summary>
    ''' MenuBar  Tab email visible method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNiaMnuNewMailMessage_btnRemoveFromMatter_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsEmailGroupVisible(oControl)
    End Function

    ''' <summary>
    ''' MenuBar  Tab email visible method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNia_mnuAttachments_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' The attachments menu needs a matter-based email and no ObvoLio availability. Its PDF
        ' and original format buttons are gated only by group visibility, so this menu decides
        ' whether they can be reached.
        If IsEmailMatterBased(oControl) AndAlso Not BrilaTro.ObvoLio.Share.ObvoLio.IsObvoLioAvailable() Then Return True
        Return False
    End Function


    ''' <summary>
    ''' MenuBar office format tab visble method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNiaMnuAttachments_btnOriginalFormat_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' This checks group visibility only, not matter linkage. The parent attachments menu
        ' handles that.
        Return IsEmailGroupVisible(oControl)

    End Function

    ''' <summary>
    ''' MenuBar PDFformat tab visble method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNiaMnuAttachments_btnPDFFormat_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsEmailGroupVisible(oControl)
    End Function

    ''' <summary>
    ''' MenuBar  Tab email visible method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabReadMessageGrpRenmeNia_mnuReadMessage_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsEmailMatterBased(oControl)
    End Function


    ''' <summary>
    ''' add  / edit time entry  of Menuvar visible method
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks>changed time entry label</remarks>
    Public Function TabReadMessageGrpRenmeNia_btnAddTimeEntry_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' This calls OutlookEmail directly rather than the private IsEmailMatterBased, so the
        ' AddinActive and group-visibility checks are not applied on this line.
        Return OutlookEmail.IsEmailMatterBased(oControl.Context.CurrentItem) AndAlso AddTimeEntryVisible()
    End Function
#Region "Checking / requesting rights"

    ''' <summary>
    ''' When a change message menu group can be shown it will return true, otherwise false
    ''' </summary>
    ''' <param name="oControl"></param>
    ''' <returns>boolean value, true if this group can be visible, false otherwise</returns>
    ''' <remarks></remarks>
    Private Function IsEmailGroupVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Every email helper below depends on this first check, so an inactive add-in hides all of
        ' their groups.
        If Not ThisAddIn.AddinActive Then Return False

        Return OutlookEmail.EmailGroupVisible(oControl.Context.CurrentItem)

    End Function

    ''' <summary>
    ''' Returns if the email is matter based or not
    ''' </summary>
    ''' <param name="oControl"></param>
    ''' <returns>boolean value, true if the email is matter based, false otherwise</returns>
    ''' <remarks></remarks>
    Private Function IsEmailMatterBased(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' This goes through IsEmailGroupVisible first, so an inactive add-in or a hidden group
        ' makes every email count as not matter based. Callers that negate the result, such as the
        ' assign buttons, then return True in those cases.
        If Not IsEmailGroupVisible(oControl) Then Return False

        Return OutlookEmail.IsEmailMatterBased(oControl.Context.CurrentItem)

    End Function

    ''' <summary>
    ''' Returns true when modification of the email is possible
    ''' </summary>
    ''' <param name="oControl"></param>
    ''' <returns>boolean value, true when email can be modified, false otherwise</returns>
    ''' <remarks></remarks>
    Private Function CanEmailBeModified(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Gated by group visibility like IsEmailMatterBased. This only controls Enabled, so an
        ' assign button can be visible but greyed out for an email that cannot be modified.
        If Not IsEmailGroupVisible(oControl) Then Return False

        'This group should only be visible if the email can be modified.
        Return OutlookEmail.CanEmailBeModified(oControl.Context.CurrentItem)
    End Function

    Private Function IsEmailBillableVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' An overridden time tracker hides the checkbox before any matter check runs, so the other
        ' lookups are skipped for such items.
        If OutlookEmail.IsTimeTrackerOverridden(oControl.Context.CurrentItem) Then Return False
        ' AutoTimeEnabled must be on here, while the time-assign button below is hidden when it is
        ' on. With auto time, a matter-based email shows this checkbox, and without it an unlinked
        ' email shows the time-assign button.
        Return OutlookEmail.IsEmailMatterBased(oControl.Context.CurrentItem) AndAlso
               OutlookEmail.IsTimeRecordedMatter(oControl.Context.CurrentItem) AndAlso
               [Public].PublicInformation.AutoTimeEnabled AndAlso
               ServiceLocator.Resolve(Of ElriZa.Services.Contracts.IFeatureListService)().HasAccounting
    End Function

    Private Function IsAppointmentBillableVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        ' The value is worked out again on every call for the item oControl points at, so a
        ' change to the matter link, time recording or feature list is picked up.
        _isAppointmentBillableVisible = Nothing
        If Not _isAppointmentBillableVisible.HasValue Then
            ' AndAlso stops at the first False, so the feature list service is only resolved when
            ' the item is time recorded, matter based and auto time is on.
            _isAppointmentBillableVisible = BrilaTro.OfficeApplications.Outlook.Appointments.OutlookAppointment.IsTimeRecordedMatter(oControl.Context.CurrentItem) AndAlso
                                           Appointments.OutlookAppointment.IsAppointmentMatterBased(oControl.Context.CurrentItem) AndAlso
                                           [Public].PublicInformation.AutoTimeEnabled AndAlso
                                           ServiceLocator.Resolve(Of ElriZa.Services.Contracts.IFeatureListService)().HasAccounting
        End If

        Return _isAppointmentBillableVisible.Value
    End Function


#End Region

    Public Function TabNewMailMessageGrpRenmeNia_btnSaveAndClose_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return EmailControlVisible(oControl)
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_btnSaveEmail_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return EmailControlVisible(oControl)
    End Function

    ''' <summary>
    ''' Disables the Billable checkbox if a given email can not be modified
    ''' </summary>
    ''' <param name="oControl"></param>
    ''' <returns>boolean value</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNia_btnIsBillable_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' The compose and read tabs share one rule, so they always agree for the same item.
        Return IsEmailBillableVisible(oControl)
    End Function
    Public Function TabReadMessageGrpRenmeNia_btnIsBillable_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsEmailBillableVisible(oControl)
    End Function

#Region "Menu Email compose"

    ''' <summary>
    ''' time entry label added
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function TabNewMailMessageGrpRenmeNia_btnSendWithTimeRecording_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' This calls OutlookEmail directly, like the read-message time entry button, so this line
        ' does not check AddinActive itself.
        Return OutlookEmail.IsEmailMatterBased(oControl.Context.CurrentItem) AndAlso AddTimeEntryVisible()
    End Function

#End Region


    Public Function TabNewMailMessageGrpRenmeNia_btnCloseEmail_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return EmailControlVisible(oControl)
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_btnUpdateEmail_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return EmailControlVisible(oControl)
    End Function

    Public Function TabNewMailMessage_grpAdvancedFunctions_btnInsert_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return EmailControlVisible(oControl)
    End Function

    Public Function TabNewMailMessage_grpAdvancedFunctions_btnToggleFields_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return EmailControlVisible(oControl)
    End Function

    ''' <summary>
    ''' Shared by the compose buttons. The email must be matter based and not a precedent.
    ''' </summary>
    Private Function EmailControlVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Dim bEmailControlVisible As Boolean = False
        Try
            ' The precedent check comes first, so a precedent email never shows these compose
            ' controls. It gets the Edit Email Precedent group instead, which uses the same
            ' IsPrecedent test.
            If IsPrecedent(oControl) Then Return bEmailControlVisible

            If Not IsEmailMatterBased(oControl) Then Return bEmailControlVisible

            bEmailControlVisible = True
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return bEmailControlVisible
    End Function

#End Region

#Region "Teams group functions"

    Public Function grpReadMessage_Teams_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Object
        ' Depends only on the Teams setting. The return type is Object rather than Boolean, unlike
        ' the other visibility callbacks.
        Return Emails.OutlookEmail.IsTeamsEnabled
    End Function
#End Region

#Region "Edit Email Precedent Group"

    Public Function TabNewMailMessage_grpLEAPEditEmailPrecedent_DialogLauncher_GetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' The debug-only dialog launcher, the same rule as the appointment and task groups.
        Return PublicDebug.InDebugMode
    End Function

    Public Function TabNewMailMessage_grpLEAPEditEmailPrecedent_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsPrecedent(oControl)
    End Function

    Public Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnSaveClose_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsPrecedent(oControl)
    End Function

    Public Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnClose_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsPrecedent(oControl)
    End Function

    Public Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnInsert_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsPrecedent(oControl)
    End Function


    Public Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnToggleFields_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsPrecedent(oControl)
    End Function


    Public Function TabNewMailMessage_grpLEAPEditEmailPrecedent_btnUpdateEmail_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return IsPrecedent(oControl)
    End Function

    ''' <summary>
    ''' The precedent group and its buttons all depend on this. It returns False while the add-in is
    ''' inactive, so neither the precedent nor the compose controls show then.
    ''' </summary>
    Private Function IsPrecedent(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        If Not ThisAddIn.AddinActive Then Return False
        Return OutlookEmail.IsEmailPrecedent(oControl.Context.CurrentItem)
    End Function

#End Region

#Region "Task Group"
    Public Function grpRenmeNiaTask_DialogLauncher_GetVisible(ByVal Control As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' The debug-only dialog launcher for tasks.
        Return PublicDebug.InDebugMode
    End Function

    Public Function grpRenmeNiaTask_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean

        'Check for the Add Inactive
        If ThisAddIn.AddinActive Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' ToolBar MatterAdd/Matter group visible
    ''' </summary>
    ''' <param name="oControl">Control interface</param>
    ''' <returns>boolean value of the visible property</returns>
    ''' <remarks></remarks>
    Public Function btnTask_MatterAdd_GetVisible(ByVal oControl As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Stays False when the matter check throws, so the button is hidden on error.
        Dim _bRetVal As Boolean = False
        Try
            ' Add is offered only while the task is not linked to a matter.
            _bRetVal = Not IsTaskMatterBased(oControl)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ' A failure is logged and also shown to the user, and the button stays hidden because
            ' _bRetVal keeps its False default.
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        Return _bRetVal
    End Function
#End Region

End Class
