' Supplies Outlook ribbon callbacks for this partial ribbon class. Most getImage functions return
' a fixed picture from the shared image set, while the billable ones pick an on or off toggle from
' the current item's state. ConfigureRibbon and ConfigureExplorerRibbon invalidate the stored
' ribbon so Office calls those callbacks again. CallAssignToMatterWindow builds the
' assign-to-matter dialog input from the explorer selection or the open mail, shows the dialog,
' and saves the user's sort and filter choices from the result. The other helpers decide
' context-menu visibility from hyperlinks in the mail editor's selection, extract document ids
' from such links, and decide whether time entry is offered.
Imports System.Windows.Documents
Imports BrilaTro
Imports BrilaTro.My
Imports BrilaTro.OfficeApplications.Outlook
Imports ElriZa.Robin.AssignToMatter
Imports ElriZa.Robin.AutomationLoginDetails
Imports ElriZa.Robin.Helpers
Imports ElriZa.Robin.PrismCommon
Imports ElriZa.Robin.SaveToMatter
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.VisualBasic.CallType
Imports ElriZa.Robin.Facade
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Partial Public Class RenmeNiaRibbon

    ''' <summary>
    ''' Office calls each getImage callback by the name given for the control and passes the control
    ''' that asks; the fixed-image callbacks ignore it.
    ''' </summary>
    Public Function TabNewMailMessageGrpRenmeNia_mnuNewMailMessage_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_Matter
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_mnuAttachments_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_Attach
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_btnCloseEmail_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_Cancel
    End Function

    Public Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnSaveClose_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_SaveClose
    End Function

    Public Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnInsert_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_InsertLegacyFieldsLarge
    End Function

    Public Function TabNewMailMessageGrpLEAPEditEmailPrecedent_btnToggleFields_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_ToggleFieldsLarge
    End Function

    Public Function TabNewMailMessage_grpAdvancedFunctions_btnInsert_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_InsertLegacyFields
    End Function

    Public Function TabNewMailMessage_grpAdvancedFunctions_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_ToggleFields_Small
    End Function

    ''' <summary>
    ''' Shares the save-to-matter icon helper with the task add button, so both pictures change
    ''' together.
    ''' </summary>
    Public Function TabMailGrpRenmeNia_btnSaveToMatter_getImage(ByVal oControl As IRibbonControl) As Object
        Return ReturnSaveToLEAPIcon()
    End Function

    Public Function btnTask_MatterAdd_getImage(ByVal oControl As IRibbonControl) As Object
        Return ReturnSaveToLEAPIcon()
    End Function

    Public Function mnuTask_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_Matter
    End Function

    Public Function btnTask_DueDate_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_DueDate
    End Function

    Public Function btnTask_AddTimeEntry_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_AddTimeEntry
    End Function

    Public Function btnTask_CreateDocument_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_ShareDocument
    End Function

    ''' <summary>
    ''' Reads the billable flag from the open task each time Office asks, so the picture only
    ''' changes after the control or the ribbon is invalidated.
    ''' </summary>
    Public Function btnTask_IsBillable_getImage(ByVal oControl As IRibbonControl) As Object
        If BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.IsBillable(oControl.Context.CurrentItem) Then
            Return BrilaTro.Images.PublicImages.Image_Toggle_On
        Else
            Return BrilaTro.Images.PublicImages.Image_Toggle_Off
        End If
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_btnSelectMatterContact_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_Contacts
    End Function

    Public Function TabAppointment_grpRenmeNia_btnSelectMatterContact_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_SelectAttendees
    End Function

    ''' <summary>
    ''' The three attachment entries share the small save icon helper.
    ''' </summary>
    Public Function btnAttachments_AssignAttachments_getImage(ByVal oControl As IRibbonControl) As Object
        Return ReturnSaveToLEAPIconSmall()
    End Function

    Public Function btnContextMenuAttachments_SaveAllAttachments_GetImage(ByVal oControl As IRibbonControl) As Object
        Return ReturnSaveToLEAPIconSmall()
    End Function

    Public Function btnContextMenuAttachments_SaveSelectedAttachment_GetImage(ByVal oControl As IRibbonControl) As Object
        Return ReturnSaveToLEAPIconSmall()
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_btnSaveAndClose_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_SaveDraftClose
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_btnSaveEmail_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_Save
    End Function

    ''' <summary>
    ''' Same toggle rule as the read-message callback below, but applied to a mail being composed.
    ''' </summary>
    Public Function TabNewMailMessageGrpRenmeNia_btnIsBillable_getImage(ByVal oControl As IRibbonControl) As Object
        If BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.IsBillable(oControl.Context.CurrentItem) Then
            Return BrilaTro.Images.PublicImages.Image_Toggle_On
        Else
            Return BrilaTro.Images.PublicImages.Image_Toggle_Off
        End If
    End Function

    Public Function TabReadMessageGrpRenmeNia_btnIsBillable_getImage(ByVal oControl As IRibbonControl) As Object
        ' The compose and read callbacks both use OutlookEmail.IsBillable, so both tabs show the
        ' same state for the same item.
        If BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.IsBillable(oControl.Context.CurrentItem) Then
            Return BrilaTro.Images.PublicImages.Image_Toggle_On
        Else
            Return BrilaTro.Images.PublicImages.Image_Toggle_Off
        End If
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_btnSendWithTimeRecording_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_TimeSend
    End Function

    Public Function TabNewMailMessageGrpRenmeNia_btnUpdateEmail_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_Update_Small
    End Function

    Public Function TabNewMailMessage_grpLEAPEditEmailPrecedent_btnUpdateEmail_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_Update_Large
    End Function

    Public Function TabReadMessageGrpRenmeNia_btnTimeAssignToMatter_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_NewTimeEntry
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttendee_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_SelectAttendees
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnSubscriberAttendee_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_ViewSubscribersAttendees
    End Function

    Public Function btnTask_AddAssignee_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_SelectAttendees
    End Function

    Public Function btnTask_btnSubscriberAttendee_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_ViewSubscribersAttendees
    End Function

    Public Function TabAppointmentGrpRenmeNiaMnuReadMessage_btnAttachments_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_ShareDocument
    End Function

    Public Function btnTask_Attachments_getImage(ByVal oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_ShareDocument
    End Function

    Public Function btnTask_AddLink_GetImage(oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_InsertDocument_Link
    End Function
    Public Function btnTeamsSendDocument_getImage(oControl As IRibbonControl) As Object
        Return BrilaTro.Images.PublicImages.Image_TeamsShareDocument
    End Function
    ''' <summary>
    ''' Invalidate makes Office re-query every callback of this ribbon. m_oRibbon is Nothing until
    ''' the ribbon has been loaded, and the call is skipped in that case.
    ''' </summary>
    Public Sub ConfigureRibbon()
        If Not IsNothing(m_oRibbon) Then
            m_oRibbon.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes only the two explorer buttons named here and leaves the cached state of every
    ''' other control alone.
    ''' </summary>
    Public Sub ConfigureExplorerRibbon()
        If Not IsNothing(m_oRibbon) Then
            m_oRibbon.InvalidateControl("TabMailGrpRenmeNia_btnAssignedToMatter")
            m_oRibbon.InvalidateControl("TabMailGrpRenmeNia_btnSaveToMatter")
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing when the dialog gives nothing back or when any step throws. The exception is
    ''' logged at debug level and not rethrown, so callers must check for Nothing.
    ''' </summary>
    Private Function CallAssignToMatterWindow(oControl As IRibbonControl, Optional hasBillableToggle As Boolean = True) As AssignToMatterOutput
        ' Shown before any work starts. It is hidden through the callback handed to the dialog,
        ' or by this method when an error occurs.
        BrilaTro.Tools.StatusForm.StatusFormShow("Loading Matters...")
        Dim output As AssignToMatterOutput = Nothing
        Try
            Dim uiApplicationFacadeService As New UIApplicationFacadeService()
            Dim saveToMatterInput As New AssignToMatterInput()
            ' The staff id and auth token are read fresh each time the dialog opens.
            saveToMatterInput.StaffId = BrilaTro.My.Staff.Staff.StaffGUID.ToString()
            saveToMatterInput.AuthToken = BrilaTro.Modules.Auth.LeapAuth.GetAuthToken()
            saveToMatterInput.Mode = SourceApp.Outlook
            ' The explorer and open-mail branches below set both flags anyway, so passing False
            ' for hasBillableToggle only leaves them unset in other contexts. Both flags take the
            ' auto-time setting, which means billable starts on exactly when auto time is enabled.
            If hasBillableToggle Then
                saveToMatterInput.IsAutotimeEnabled = BrilaTro.Public.PublicInformation.AutoTimeEnabled
                saveToMatterInput.IsBillable = BrilaTro.Public.PublicInformation.AutoTimeEnabled
            End If

            ' In the explorer context the dialog works on every selected email, and the proposed
            ' name comes from the rename-text helper. A suggested search is added only when that
            ' setting is on.
            If oControl.Context.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olExplorer Then
                saveToMatterInput.DocumentName = BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.GetRenameText(oControl.Context)
                saveToMatterInput.SelectedEmails = OfficeApplications.Outlook.Emails.OutlookEmail.GetSelectedEmails(oControl.Context)
                If (BrilaTro.My.SuggestedSearchSettings.Enabled) Then
                    saveToMatterInput.SuggestedMatterSearch =
                         BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.GetSuggestedMatterSearchText(oControl.Context)
                End If
                saveToMatterInput.IsAutotimeEnabled = BrilaTro.Public.PublicInformation.AutoTimeEnabled
                saveToMatterInput.IsBillable = BrilaTro.Public.PublicInformation.AutoTimeEnabled
            ElseIf TypeOf oControl.Context.CurrentItem Is MailItem Then
                Dim currentItem As MailItem = CType(oControl.Context.CurrentItem, MailItem)
                Dim selectedEmails = New List(Of MailItem)
                selectedEmails.Add(currentItem)
                If (BrilaTro.My.SuggestedSearchSettings.Enabled) Then
                    saveToMatterInput.SuggestedMatterSearch =
                        BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.GetSuggestedSearchString(currentItem)
                End If
                saveToMatterInput.SelectedEmails = selectedEmails
                saveToMatterInput.DocumentName = currentItem.Subject
                saveToMatterInput.IsAutotimeEnabled = BrilaTro.Public.PublicInformation.AutoTimeEnabled
                saveToMatterInput.IsBillable = BrilaTro.Public.PublicInformation.AutoTimeEnabled
            End If

            saveToMatterInput.WindowTitle = BrilaTro.My.AutomationSettings.ApplicationName
            saveToMatterInput.WindowIcon = BrilaTro.My.AutomationSettings.ApplicationIcon
            ' Settings stored by earlier runs under this key restore the sort, filter, short-name
            ' mode and default folders. A missing element yields Nothing through the ?. operator.
            Dim formSettings = BrilaTro.My.AutomationSettings.GetFormSettings("fAssignToMatter-v2")
            If formSettings IsNot Nothing Then
                saveToMatterInput.SortMemberPath = formSettings.Element("SortMemberPath")?.Value
                saveToMatterInput.SortDirection = CInt(formSettings.Element("SortDirection")?.Value)
                saveToMatterInput.SelectedMatterFilter = formSettings.Element("Filter")?.Value
                saveToMatterInput.IsShortName = formSettings.Element("IsShortName")?.Value.ToBoolean()
                saveToMatterInput.DefaultFolders = BrilaTro.My.AutomationSettings.GetDefaultFolders(formSettings, SourceApp.Outlook)
            End If
            ' The dialog receives the hide routine so that the loading status closes once the
            ' dialog is ready, not before.
            Dim statusFormHide As System.Action = AddressOf BrilaTro.Tools.StatusForm.StatusFormHide
            output = uiApplicationFacadeService.ShowAssignToMatterDialog(saveToMatterInput, statusFormHide)
            If output IsNot Nothing Then
                ' A rename is marked only when the dialog returns a non-empty name that differs
                ' from the proposed one. For example, proposed "Lease" and returned "Lease signed"
                ' sets IsRenamed, while an empty returned name leaves the flag as the dialog set
                ' it.
                If Not String.IsNullOrEmpty(output.DocumentName) Then
                    If saveToMatterInput.DocumentName <> output.DocumentName Then
                        output.IsRenamed = True
                    End If
                End If
                ' Persists the choices so that the next GetFormSettings read starts from them.
                ' This runs only when the dialog produced output.
                BrilaTro.My.AutomationSettings.SetSaveToMatterFormSettings(output.SelectedFilter, output.SortDirection,
                                                                  output.SortMemberPath, output.IsShortName, SourceApp.Outlook, output.MatterId, output.FolderId)
            End If
        Catch ex As System.Exception
            ' The status form is hidden here as well, because the dialog's callback may never have
            ' run if the failure happened before or inside the dialog.
            BrilaTro.Tools.StatusForm.StatusFormHide()
            _logger.Debug(ex)
        End Try
        Return output
    End Function
    ''' <summary>
    ''' Superdiary items and ordinary appointments are checked for matter links by separate
    ''' routines, chosen by the kind of the current item.
    ''' </summary>
    Public Function IsAppointmentMatterBased(oControl As IRibbonControl) As Boolean
        If SuperDiary.SuperDiary.IsSuperdiaryItem(oControl.Context.CurrentItem) Then
            Return OfficeApplications.Outlook.Appointments.OutlookAppointment.IsSuperdiaryAppontmentMatterBased(oControl.Context.CurrentItem)
        Else
            Return OfficeApplications.Outlook.Appointments.OutlookAppointment.IsAppointmentMatterBased(oControl.Context.CurrentItem)
        End If
    End Function

    ''' <summary>
    ''' Expects the current item to be a MailItem with an open inspector. Walks each table touching
    ''' the Word editor's selection and shows the entry as soon as one table holds a sharing link.
    ''' </summary>
    Public Function ContextMenuTable_RemoveObvoLioAttachment_GetVisible(ByVal oControl As IRibbonControl) As Boolean

        For Each table In CType(oControl.Context.CurrentItem, MailItem).GetInspector.WordEditor.Application.Selection.Range.Tables

            Dim hyperlinks = table.Range.Hyperlinks

            If ContainsObvoLioHyperlink(hyperlinks) Then
                Return True
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' Applies the same test to the hyperlinks of the selection itself, for the hyperlink context
    ''' menu.
    ''' </summary>
    Public Function ContextMenuHyperlink_RemoveObvoLioAttachment_GetVisible(ByVal oControl As IRibbonControl) As Boolean
        Dim hyperlinks = CType(oControl.Context.CurrentItem, MailItem).GetInspector.WordEditor.Application.Selection.Range.Hyperlinks
        Return ContainsObvoLioHyperlink(hyperlinks)

    End Function
    ''' <summary>
    ''' Late-bound so it accepts Word hyperlink collections from either a table range or a
    ''' selection. Returns True at the first address that begins with the sharing prefix, and False
    ''' for Nothing or an empty collection.
    ''' </summary>
    Private Function ContainsObvoLioHyperlink(hyperlinks As Object) As Boolean
        If (hyperlinks IsNot Nothing AndAlso hyperlinks.Count() > 0) Then
            For Each hyperlink In hyperlinks
                If hyperlink.Address.StartsWith("http://sharing.example") Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function
    ''' <summary>
    ''' Returns a List(Of String) typed as Object. The list is empty when there are no hyperlinks or
    ''' no matches, and an id found in two links is added twice.
    ''' </summary>
    Private Function GetDocumentIdsFromHyperlinks(hyperlinks As Object) As Object

        Dim documentIds As List(Of String) = New List(Of String)()

        If (hyperlinks IsNot Nothing AndAlso hyperlinks.Count() > 0) Then
            ' Captures the text after the prefix's "/?documentId=" up to the first "&". The
            ' lookahead requires an "&", so prefix/?documentId=abc&v=1 yields abc, while
            ' prefix/?documentId=abc with nothing after it gives no match.
            Dim rx As Regex = New Regex(String.Format("(?:{0}\/\?documentId\=)(.*?)(?=\&.*)", "http://sharing.example"))

            For Each hyperlink In hyperlinks
                ' A failed match still returns a group whose Value is an empty string, not
                ' Nothing, so empty values are skipped.
                Dim documentId As String = rx.Match(hyperlink.Address)?.Groups?(1)?.Value

                If Not String.IsNullOrEmpty(documentId) Then
                    documentIds.Add(documentId)

                End If
            Next
        End If

        Return documentIds
    End Function

    ''' <summary>
    ''' Enterprise firms always get time entry. Other firms get it only when accounting is present
    ''' and auto time is off: accounting with auto time off gives True, and auto time on or no
    ''' accounting gives False.
    ''' </summary>
    Private Function AddTimeEntryVisible() As Boolean
        ' Both services are resolved from ServiceLocator on every call, so their registrations
        ' must exist before the ribbon asks.
        Dim isEnterprise As Boolean = ServiceLocator.Resolve(Of IFirmService)().IsEnterpriseFirm
        Dim hasAccounting As Boolean = ServiceLocator.Resolve(Of IFeatureListService)().HasAccounting
        Return isEnterprise OrElse (hasAccounting AndAlso (Not BrilaTro.Public.PublicInformation.AutoTimeEnabled))
    End Function

End Class
