' Ribbon callbacks for the Outlook add-in: click handlers that act on the item in the active
' inspector or in the control's context, and GetLabel callbacks that return captions for buttons,
' menus and groups. The email update and ObvoLio removal handlers share one path. They read the
' Word editor behind the mail, take the hyperlinks in the current selection or in the selected
' tables, and turn them into document IDs with GetDocumentIdsFromHyperlinks. Those IDs then go to
' OutlookEmail. The dialog and share handlers call ConfigureRibbon after the action returns.
' Labels come either from GetButtonLabel with a resource key, or from the Outlook helper classes,
' which get resource sets for Outlook's current culture plus the default set.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Resources
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Logging
Imports BrilaTro
Imports BrilaTro.Extensions
Imports BrilaTro.InterfaceToUI
Imports BrilaTro.LEAPSystem
Imports BrilaTro.Modules
Imports BrilaTro.Modules.DataAccess
Imports BrilaTro.Modules.Misc
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.OfficeApplications.Outlook.Appointments
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports BrilaTro.OfficeApplications.Outlook.Tasks
Imports BrilaTro.SuperDiary
Imports BrilaTro.[Public]
Imports ElriZa.Services.Utils
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Tools.Ribbon
Imports BrilaTro.OfficeApplications.Outlook.Utils

Partial Public Class RenmeNiaRibbon
    Implements IRibbonExtensibility

#Region "NewMailMessage TbTabNewMailMessage"

#Region "Group New Mail Message"

    ''' <summary>
    ''' Closes the open item window. olPromptForSave makes Outlook ask whether to save unsaved
    ''' changes rather than saving or discarding them silently.
    ''' </summary>
    Sub TabNewMailMessageGrpRenmeNia_btnCloseEmail_Click(oControl As IRibbonControl)
        ' The work is passed as a lambda to CorrelationIdUtil.CorrelatedRibbonOnAction together
        ' with the clicked control. Both update handlers below use the same wrapper.
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl,
                                                   Sub()

                                                       ' ActiveInspector is read at click time, so the
                                                       ' window closed is whichever inspector is active
                                                       ' then. It is not looked up through oControl.
                                                       Globals.ThisAddIn.Application.ActiveInspector.Close(OlInspectorClose.olPromptForSave)

                                                   End Sub)
    End Sub

    ''' <summary>
    ''' Collects document IDs from hyperlinks in the selected part of the mail body. It then asks
    ''' OutlookEmail.UpdateEmail to update the mail against them, with the unlink window shown and
    ''' complete relinking allowed.
    ''' </summary>
    Sub TabNewMailMessageGrpRenmeNia_btnUpdateEmail_Click(oControl As IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl,
                                                   Sub()

                                                       ' CurrentItem is an Object assigned to a MailItem
                                                       ' variable. If the active inspector holds another
                                                       ' item type, the runtime conversion throws here,
                                                       ' before any hyperlink is read.
                                                       Dim oMail As MailItem = Globals.ThisAddIn.Application.ActiveInspector.CurrentItem
                                                       Dim olInspector As [Inspector] = oMail.GetInspector()
                                                       Dim oRange As Range
                                                       Dim oHyperlinks As Hyperlinks
                                                       Dim DocumentIDs As New List(Of String)
                                                       Dim wordDoc As Document
                                                       Dim oNewCC As String = String.Empty

                                                       'Get the document IDs from the hyperlinks in the email
                                                       wordDoc = olInspector.WordEditor
                                                       ' WordEditor exposes the mail body as a Word
                                                       ' Document. Selection.Range limits the scan to what
                                                       ' the user has selected, so hyperlinks outside the
                                                       ' selection contribute no IDs.
                                                       oRange = wordDoc.Application.Selection.Range
                                                       oHyperlinks = oRange.Hyperlinks
                                                       ' AddRange appends to the list declared above. When
                                                       ' no hyperlink lies in the selection, the list stays
                                                       ' empty and UpdateEmail is still called with it.
                                                       DocumentIDs.AddRange(GetDocumentIdsFromHyperlinks(oHyperlinks))

                                                       'Update the email
                                                       OutlookEmail.UpdateEmail(Globals.ThisAddIn.Application.ActiveInspector.CurrentItem, DocumentIDs, AddressOf OnUpdateEmailWindowClosed,
                                                        New OutlookEmail.UpdateEmailOptions With {
                                                            .ShowUnLinkWindow = True,
                                                            .AllowCompleteRelink = True
                                                        })

                                                   End Sub)
    End Sub

    ''' <summary>
    ''' Same steps as TabNewMailMessageGrpRenmeNia_btnUpdateEmail_Click. The difference is that
    ''' UpdateEmail is called without an UpdateEmailOptions argument, so OutlookEmail's defaults
    ''' apply instead of ShowUnLinkWindow and AllowCompleteRelink set to True.
    ''' </summary>
    Sub TabNewMailMessage_grpLEAPEditEmailPrecedent_btnUpdateEmail_Click(oControl As IRibbonControl)
        CorrelationIdUtil.CorrelatedRibbonOnAction(oControl,
                                                   Sub()

                                                       Dim oMail As MailItem = Globals.ThisAddIn.Application.ActiveInspector.CurrentItem
                                                       Dim olInspector As [Inspector] = oMail.GetInspector()
                                                       Dim oRange As Range
                                                       Dim oHyperlinks As Hyperlinks
                                                       Dim DocumentIDs As New List(Of String)
                                                       Dim wordDoc As Document
                                                       Dim oNewCC As String = String.Empty

                                                       'Get the document IDs from the hyperlinks in the email
                                                       wordDoc = olInspector.WordEditor
                                                       ' As in the other update handler, only hyperlinks
                                                       ' inside the current Word selection are read.
                                                       oRange = wordDoc.Application.Selection.Range
                                                       oHyperlinks = oRange.Hyperlinks
                                                       DocumentIDs.AddRange(GetDocumentIdsFromHyperlinks(oHyperlinks))

                                                       'Update the email
                                                       OutlookEmail.UpdateEmail(Globals.ThisAddIn.Application.ActiveInspector.CurrentItem, DocumentIDs, AddressOf OnUpdateEmailWindowClosed)

                                                   End Sub)
    End Sub

#End Region

#Region "Table context menu"

    ''' <summary>
    ''' Removes only ObvoLio attachments from a selected table (context menu)
    ''' </summary>
    ''' <param name="oControl"></param>
    Sub ContextMenuTable_RemoveObvoLioAttachment_Click(oControl As IRibbonControl)
        ' The context item is cast to MailItem with CType, which throws InvalidCastException if
        ' the menu was raised on another item type. Its inspector gives access to the Word editor
        ' holding the body.
        Dim objInspector As Microsoft.Office.Interop.Outlook.Inspector = CType(oControl.Context.CurrentItem, MailItem).GetInspector
        Dim docIDList As New List(Of String)

        ' These are the tables of the selected range. Hyperlinks are then gathered through each
        ' table's own Range, which covers the whole table, so links in unselected cells of a
        ' touched table are included too.
        Dim tablesinselection = objInspector.WordEditor.Application.Selection.Range.Tables

        If tablesinselection.Count > 0 Then
            For Each tbl In tablesinselection
                ' Each table's IDs are appended in table order, so the same document linked in two
                ' tables appears twice in docIDList.
                Dim tblHyperlinks = tbl.Range.Hyperlinks
                docIDList.AddRange(GetDocumentIdsFromHyperlinks(tblHyperlinks))
            Next
        End If

        ' When the selection holds no tables, docIDList is empty and RemoveObvoLioAttachments
        ' still runs, with an empty list.
        OutlookEmail.RemoveObvoLioAttachments(oControl.Context.CurrentItem, docIDList)

    End Sub

    ''' <summary>
    ''' Removes only ObvoLio attachments from a selected hyperlink(s) (context menu)
    ''' </summary>
    ''' <param name="oControl"></param>
    Sub ContextMenuHyperlink_RemoveObvoLioAttachment_Click(oControl As IRibbonControl)
        ' One chain casts the context item to MailItem, opens its Word editor and takes the
        ' hyperlinks of the current selection only. Links elsewhere in the body are ignored.
        Dim Hyperlinks = CType(oControl.Context.CurrentItem, MailItem).GetInspector.WordEditor.Application.Selection.Range.Hyperlinks
        Dim DocumentIDs = GetDocumentIdsFromHyperlinks(Hyperlinks)

        ' Whatever IDs GetDocumentIdsFromHyperlinks returns are passed straight on. Neither
        ' context-menu handler goes through CorrelatedRibbonOnAction.
        OutlookEmail.RemoveObvoLioAttachments(oControl.Context.CurrentItem, DocumentIDs)
    End Sub

#End Region

#End Region

#Region "Tab Read"

#Region "Appointment - Group LEAP"

    ''' <summary>
    ''' Shows the subscribers dialog for the context appointment. ConfigureRibbon runs only after
    ''' that call returns, so it sees the item as the dialog left it.
    ''' </summary>
    Sub TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttendee_Click(oControl As IRibbonControl)
        OutlookAppointment.ShowSubscribersDialog(oControl.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' Same shape as the attendee handler, but it opens the view-subscribers-and-attendees dialog
    ''' before ConfigureRibbon runs.
    ''' </summary>
    Sub TabAppointmentGrpRenmeNiaMnuReadMessage_btnSubscriberAttendee_Click(oControl As IRibbonControl)
        OutlookAppointment.ShowViewSubscribersAttendeesDialog(oControl.Context.CurrentItem)
        ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' Exceptions from the share launch or from ConfigureRibbon are logged without a message and
    ''' not rethrown, so the user sees nothing. If the launch throws, ConfigureRibbon is skipped.
    ''' </summary>
    Sub TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttachments_Click(oControl As IRibbonControl)
        Try
            InterfaceToUI.LaunchOutlookShareForAppointment(oControl.Context.CurrentItem)
            ConfigureRibbon()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

#End Region

#Region "TaskItem"

    ''' <summary>
    ''' Adding matter contacts as assignee
    ''' </summary>
    ''' <param name="oControl"></param>
    Sub btnTask_AddAssignee_Click(oControl As IRibbonControl)
        ' _isSuperDiary is a class field, not read from the clicked item, so the dialog gets
        ' whatever value the field holds at click time.
        OutlookTask.ShowMatterContactsInDialog(oControl.Context.CurrentItem, _isSuperDiary)
        ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' Saving attachments
    ''' </summary>
    ''' <param name="oControl"></param>
    Sub btnTask_Attachments_Click(oControl As IRibbonControl)
        ' Same try, log and swallow pattern as the appointment attachments handler.
        ' ConfigureRibbon runs only if the task share launch returns normally.
        Try
            InterfaceToUI.LaunchOutlookShareForTask(oControl.Context.CurrentItem)


            ConfigureRibbon()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    Sub btnTask_btnSubscriberAttendee_Click(oControl As IRibbonControl)
        ' Passes the same _isSuperDiary field as the assignee handler, then refreshes through
        ' ConfigureRibbon.
        OutlookTask.ShowSubscribersAssigneesDialog(oControl.Context.CurrentItem, _isSuperDiary)
        ConfigureRibbon()
    End Sub

#End Region

#Region "Appointment - Group Teams"

    Sub btnAppointment_TeamsSendDocument_Click(oControl As IRibbonControl)
        ' The Teams handlers make a single call with the context item. They have no error handling
        ' and no ConfigureRibbon call, so exceptions reach the ribbon caller.
        OutlookAppointment.SendToTeams(oControl.Context.CurrentItem)
    End Sub

#End Region

#Region "Mail - Group Teams"

    Sub btnReadMail_TeamsSendDocument_Click(oControl As IRibbonControl)
        ' Same single call as the appointment Teams handler, routed to OutlookEmail for mail
        ' items.
        OutlookEmail.SendToTeams(oControl.Context.CurrentItem)
    End Sub

#End Region

#Region "TaskItem - Group Teams"

    Sub btnTask_TeamsSendDocument_Click(oControl As IRibbonControl)
        ' Task version of the Teams send, with the same lack of error handling and ribbon refresh.
        OutlookTask.SendToTeams(oControl.Context.CurrentItem)
    End Sub

#End Region

#End Region

#Region "Group Table"
    ''' <summary>
    ''' Gets the label for the Save Attachments(s) context menu button for Table.
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    Function btnContextMenuAttachments_SaveSelectedAttachment_GetLabel(control As IRibbonControl) As String

        ' GetAttachmentSelection is given the control. A Nothing result yields an empty label.
        Dim selectedAttachments = GetAttachmentSelection(control)

        If selectedAttachments Is Nothing Then
            Return String.Empty
        End If

        ' This parses as (Count = 1) = False, which means Count is not 1. For example, Count 1
        ' gives False = False? No: (1 = 1) is True, True = False is False, so the single label is
        ' used. Count 3 gives (False) = False, which is True, so the multiple label is used. Count
        ' 0 also takes the multiple branch.
        If selectedAttachments.Count = 1 = False Then
            Return GetButtonLabel("btnContextMenuAttachments_SaveSelectedAttachmentMultipleAttachments_Label", control)
        Else
            Return GetButtonLabel("btnContextMenuAttachments_SaveSelectedAttachmentSingleAttachment_Label", control)
        End If

    End Function
#End Region

#Region "GetLabel"


#Region "Group LEAP - Appointment"

    Function TabAppointmentGrpRenmeNia_mnuReadMessage_GetLabel(control As IRibbonControl) As String

        ' The culture is Outlook's current culture. resourceSet holds the strings for it and
        ' defaultResourceSet the default strings, and both are handed to the helper.
        Dim culture As CultureInfo = LanguageUtils.GetCurrentCultureInfo(HostApplicationTypes.MicrosoftOutlook)
        Dim resourceManager As ResourceManager = GetResourceManager()

        Dim resourceSet As ResourceSet = LanguageUtils.GetResourceSet(resourceManager, culture)
        Dim defaultResourceSet As ResourceSet = LanguageUtils.GetDefaultResourceSet(resourceManager)

        ' IsSuperdiaryItem is evaluated on the same context item and passed as a flag, so the
        ' appointment caption depends on whether the item is a super diary item.
        Return OutlookAppointment.GetAppointmentButtonLabel(control.Context.CurrentItem, SuperDiary.IsSuperdiaryItem(control.Context.CurrentItem), resourceSet, defaultResourceSet)

    End Function

    Function TabReadMessageGrpRenmeNia_mnuReadMessage_GetLabel(control As IRibbonControl) As String

        Dim culture As CultureInfo = LanguageUtils.GetCurrentCultureInfo(HostApplicationTypes.MicrosoftOutlook)
        Dim resourceManager As ResourceManager = GetResourceManager()

        Dim resourceSet As ResourceSet = LanguageUtils.GetResourceSet(resourceManager, culture)
        Dim defaultResourceSet As ResourceSet = LanguageUtils.GetDefaultResourceSet(resourceManager)

        ' Uses the same resource-set setup as the appointment menu label. The caption itself comes
        ' from OutlookEmail.GetAssignMatterButtonLabel for the context mail.
        Return OutlookEmail.GetAssignMatterButtonLabel(control.Context.CurrentItem, resourceSet, defaultResourceSet)

    End Function

    ''' <summary>
    ''' The control argument is not used, because the label comes from the item selected in the
    ''' explorer. Any exception is logged and turned into an empty string so the ribbon still
    ''' receives a label.
    ''' </summary>
    Function TabMailGrpRenmeNia_btnAssignedToMatter_GetLabel(control As IRibbonControl) As String
        Dim label As String

        Try

            label = OutlookEmail.GetSelectedExplorerItemLabel

        Catch ex As Exception
            _logger.Error(ex, "Failed to get label")
            Return String.Empty
        End Try

        Return label

    End Function

    Function TabAppointment_grpRenmeNia_GetLabel(control As IRibbonControl) As String
        ' Most plain label callbacks pass GetButtonLabel a resource key formed from the callback
        ' name, with _GetLabel replaced by _Label.
        Return GetButtonLabel("TabAppointment_grpRenmeNia_Label", control)
    End Function


#End Region

#Region "Group LEAP - Attachments"

    Function TabSetAttachments_grpRenmeNia_GetLabel(control As IRibbonControl) As String
        ' Follows the callback-name key pattern for the attachments group.
        Return GetButtonLabel("TabSetAttachments_grpRenmeNia_Label", control)
    End Function

#End Region

#Region "NewMailMessage TbTabNewMailMessage"

#Region "Group New Mail Message"

    Function TabNewMailMessageGrpRenmeNia_mnuNewMailMessage_GetLabel(control As IRibbonControl) As String

        Dim culture As CultureInfo = LanguageUtils.GetCurrentCultureInfo(HostApplicationTypes.MicrosoftOutlook)
        Dim resourceManager As ResourceManager = GetResourceManager()

        Dim resourceSet As ResourceSet = LanguageUtils.GetResourceSet(resourceManager, culture)
        Dim defaultResourceSet As ResourceSet = LanguageUtils.GetDefaultResourceSet(resourceManager)

        ' Makes the same call as TabReadMessageGrpRenmeNia_mnuReadMessage_GetLabel, so compose and
        ' read windows derive the assign-matter caption the same way.
        Return OutlookEmail.GetAssignMatterButtonLabel(control.Context.CurrentItem, resourceSet, defaultResourceSet)

    End Function

    Function TabReadMessage_grpRenmeNia_GetLabel(control As IRibbonControl) As String
        ' Read, new and new-mail group captions each have their own resource key, even where the
        ' groups sit in similar tabs.
        Return GetButtonLabel("TabReadMessage_grpRenmeNia_Label", control)
    End Function

    Function TabNewMessage_grpRenmeNia_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMessage_grpRenmeNia_Label", control)
    End Function

    Function TabNewMailMessage_grpRenmeNia_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessage_grpRenmeNia_Label", control)
    End Function

    Function TabNewMailMessage_grpLEAPEditEmailPrecedent_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessage_grpLEAPEditEmailPrecedent_Label", control)
    End Function

    Function TabMail_grpRenmeNia_GetLabel(control As IRibbonControl) As String

        Return GetButtonLabel("TabMail_grpRenmeNia_Label", control)

    End Function

#End Region

#Region "Group TaskItem"

    Function grpRenmeNiaTask_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("grpRenmeNiaTask_Label", control)
    End Function

    ''' <summary>
    ''' Builds the task menu caption from OutlookTask using the current-culture and default resource
    ''' sets.
    ''' </summary>
    Function mnuTask_GetLabel(control As IRibbonControl) As String

        'initialize
        Dim label As String = String.Empty

        ' The culture and resource lookups sit outside the Try. Exceptions from them reach the
        ' ribbon rather than the error dialog below.
        Dim culture As CultureInfo = LanguageUtils.GetCurrentCultureInfo(HostApplicationTypes.MicrosoftOutlook)
        Dim resourceManager As ResourceManager = GetResourceManager()

        Dim resourceSet As ResourceSet = LanguageUtils.GetResourceSet(resourceManager, culture)
        Dim defaultResourceSet As ResourceSet = LanguageUtils.GetDefaultResourceSet(resourceManager)

        Try

            label = OutlookTask.GetAssignTaskMatterButtonLabel(control.Context.CurrentItem, resourceSet, defaultResourceSet)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ' Unlike the explorer label callback, this one also shows an unexpected-error dialog
            ' to the user whenever fetching the task label fails.
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        Return label

    End Function

#End Region

#Region "Group Attachments"

    Function grpRenmeNiaAttachments_GetLabel(Control As IRibbonControl) As String

        Return PublicInformation.ApplicationName 'no need to translate

    End Function

    Function btnAttachments_GetLabel(control As IRibbonControl) As String
        ' This key does not follow the callback-name pattern; it reuses
        ' SaveAttachmentToMatterButton_Label.
        Return GetButtonLabel("SaveAttachmentToMatterButton_Label", control)
    End Function

#End Region

#Region "Editing"

#Region "Is Billable"
    ''' <summary>
    ''' Get Label for billable button on editing appointments (btnAppointmentIsBillable_GetLabel resp btnTask_IsBillable_GetLabel)
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    Overloads Function TabAppointment_grpRenmeNia_btnIsBillable_GetLabel(control As IRibbonControl) As String
        ' The billable label helpers receive the ResourceManager itself rather than prepared
        ' resource sets. Only the appointment version also takes the super diary flag.
        Return OutlookAppointment.GetBillableLabel(control.Context.CurrentItem, SuperDiary.IsSuperdiaryItem(control.Context.CurrentItem), GetResourceManager())
    End Function

    Function btnTask_IsBillable_GetLabel(oControl As IRibbonControl) As String
        ' The task billable label has no super diary flag, unlike the appointment one.
        Return OutlookTask.GetBillableLabel(oControl.Context.CurrentItem, GetResourceManager())
    End Function

    Function TabNewMailMessageGrpRenmeNia_btnIsBillable_GetLabel(control As IRibbonControl) As String
        ' Compose and read callbacks share OutlookEmail.GetBillableLabel, so both show the same
        ' billable caption for the same item.
        Return OutlookEmail.GetBillableLabel(control.Context.CurrentItem, GetResourceManager())
    End Function

    Function TabReadMessageGrpRenmeNia_btnIsBillable_GetLabel(control As IRibbonControl) As String
        Return OutlookEmail.GetBillableLabel(control.Context.CurrentItem, GetResourceManager())
    End Function

#End Region

    Function TabNewMailMessageGrpRenmeNia_btnSendWithTimeRecording_GetLabel(control As IRibbonControl) As String
        ' From here on, each editing-button label is a direct GetButtonLabel lookup keyed by its
        ' callback name.
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNia_btnSendWithTimeRecording_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNia_btnSaveAndClose_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNia_btnSaveAndClose_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNia_btnCloseEmail_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNia_btnCloseEmail_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNia_btnShareFile_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNia_btnShareFile_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNia_mnuAttachments_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNia_mnuAttachments_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNiaMnuAttachments_btnShareFile_GetLabel(control As IRibbonControl) As String
        ' The share-file button inside the attachments menu has its own key, separate from the
        ' group-level share-file button above.
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNiaMnuAttachments_btnShareFile_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNiaMnuAttachments_btnOriginalFormat_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNiaMnuAttachments_btnOriginalFormat_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNiaMnuAttachments_btnPDFFormat_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNiaMnuAttachments_btnPDFFormat_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNia_btnSelectMatterContact_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNia_btnSelectMatterContact_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNiaMnuNewMailMessage_btnChangeMatter_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNiaMnuNewMailMessage_btnChangeMatter_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNiaMnuNewMailMessage_btnRemoveFromMatter_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNiaMnuNewMailMessage_btnRemoveFromMatter_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNia_btnUpdateEmail_GetLabel(control As IRibbonControl) As String
        ' The compose-window update button key is distinct from the precedent-editing update key
        ' further down, though both click handlers run the same hyperlink scan.
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNia_btnUpdateEmail_Label", control)
    End Function

    Function TabNewMailMessage_grpAdvancedFunctions_btnInsert_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessage_grpAdvancedFunctions_btnInsert_Label", control)
    End Function

    Function TabNewMailMessage_grpAdvancedFunctions_btnToggleFields_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessage_grpAdvancedFunctions_btnToggleFields_Label", control)
    End Function

    Function TabNewMailMessageGrpRenmeNia_btnAssignToMatter_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpRenmeNia_btnAssignToMatter_Label", control)
    End Function

    Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnSaveClose_GetLabel(control As IRibbonControl) As String
        ' The precedent-editing group buttons use keys under
        ' TabNewMailMessageGrpLEAPEditEmailPrecedent, kept apart from the regular compose group
        ' keys.
        Return GetButtonLabel("TabNewMailMessageGrpLEAPEditEmailPrecedent_btnSaveClose_Label", control)
    End Function

    Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnClose_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpLEAPEditEmailPrecedent_btnClose_Label", control)
    End Function

    Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnInsert_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpLEAPEditEmailPrecedent_btnInsert_Label", control)
    End Function

    Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnToggleFields_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabNewMailMessageGrpLEAPEditEmailPrecedent_btnToggleFields_Label", control)
    End Function

    Function TabNewMailMessage_grpLEAPEditEmailPrecedent_btnUpdateEmail_GetLabel(control As IRibbonControl) As String
        ' This key is spelled with an underscore after TabNewMailMessage, matching its callback
        ' name rather than the precedent button keys above.
        Return GetButtonLabel("TabNewMailMessage_grpLEAPEditEmailPrecedent_btnUpdateEmail_Label", control)
    End Function

    Function ContextMenuTable_RemoveObvoLioAttachment_GetLabel(control As IRibbonControl) As String
        ' Caption for the table context-menu removal, whose click handler gathers IDs from every
        ' selected table.
        Return GetButtonLabel("ContextMenuTable_RemoveObvoLioAttachment_Label", control)
    End Function

#End Region

#End Region

#Region "Group Tablayout TabReadMessage"
    Function TabReadMessageGrpRenmeNia_btnAssignToMatter_GetLabel(control As IRibbonControl) As String
        ' Read-window matter buttons use TabReadMessageGrpRenmeNia keys, so they can differ from
        ' the compose-window captions.
        Return GetButtonLabel("TabReadMessageGrpRenmeNia_btnAssignToMatter_Label", control)
    End Function

    Function TabReadMessageGrpRenmeNia_btnTimeAssignToMatter_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabReadMessageGrpRenmeNia_btnTimeAssignToMatter_Label", control)
    End Function

    Function TabReadMessageGrpRenmeNia_GoToMatter_GetLabel(control As IRibbonControl) As String
        ' GoToMatter follows the same callback-name key pattern as the other read-window buttons.
        Return GetButtonLabel("TabReadMessageGrpRenmeNia_GoToMatter_Label", control)
    End Function

    Function TabReadMessageGrpRenmeNiaMnuReadMessage_btnChangeMatter_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabReadMessageGrpRenmeNiaMnuReadMessage_btnChangeMatter_Label", control)
    End Function

    Function TabReadMessageGrpRenmeNiaMnuReadMessage_btnRemoveFromMatter_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabReadMessageGrpRenmeNiaMnuReadMessage_btnRemoveFromMatter_Label", control)
    End Function

    Function TabReadMessageGrpRenmeNia_btnAddTimeEntry_GetLabel(control As IRibbonControl) As String
        Return GetButtonLabel("TabReadMessageGrpRenmeNia_btnAddTimeEntry_Label", control)
    End Function

    ''' <summary>
    ''' Get Label for group Teams.
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    Function grpReadMessage_Teams_GetLabel(control As IRibbonControl) As String
        ' The Teams group caption is looked up through GetButtonLabel like a button, using the
        ' grpReadMessage_Teams_Label key.
        Return GetButtonLabel("grpReadMessage_Teams_Label", control)
    End Function


    Function btnReadMessage_TeamsSendDocument_GetLabel(control As IRibbonControl) As String
        ' Caption for the read-message Teams send button, which is resolved separately from its
        ' group caption.
        Return GetButtonLabel("btnReadMessage_TeamsSendDocument_Label", control)
    End Function

#End Region

#End Region 'GetLabel

End Class
