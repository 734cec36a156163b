' Holds the Outlook ribbon button callbacks for this partial class. Each callback takes the
' clicked IRibbonControl, reads the open item from control.Context.CurrentItem, and hands the work
' to the OutlookEmail, OutlookTask or ThisAddIn helpers. Most callbacks first call
' SendEventNameToGoogle inside their own Try, so a failure there is logged and the button's action
' still runs. Task callbacks check SuperDiary items against the linked mailbox before changing the
' task, then call ConfigureRibbon so the ribbon reflects the new task state. Errors are written
' through the shared _logger and often shown with ErrorHandlerUtils.ShowUnexpectedError.
Imports Microsoft.Office.Core
Imports ElriZa.Robin
Imports ElriZa.Services.Utils
Imports BrilaTro
Imports BrilaTro.Extension
Imports BrilaTro.FileRequest
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports BrilaTro.OfficeApplications.Outlook.Tasks

Partial Public Class RenmeNiaRibbon
    Implements IRibbonExtensibility

#Region "File Request"

    ''' <summary>
    ''' Only the event call is guarded; an exception from ShowEmailAttachments is not caught here
    ''' and leaves the callback. This differs from the HTML handler only in the FileRequestFormat
    ''' passed.
    ''' </summary>
    Public Sub getAttachmentsPDF_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Document, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        OutlookEmail.ShowEmailAttachments(control.Context.CurrentItem, FileRequestFormat.PDF)
    End Sub

    ''' <summary>
    ''' Same flow as the PDF handler, but it requests FileRequestFormat.HTML.
    ''' </summary>
    Public Sub getAttachmentsHTML_Click(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Document, control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        OutlookEmail.ShowEmailAttachments(control.Context.CurrentItem, FileRequestFormat.HTML)
    End Sub

#End Region

#Region "Sort by Sender"

    ''' <summary>
    ''' Sends its event with a Nothing item, unlike the attachment handlers. It then does nothing
    ''' further unless the add-in is active and the email passes ValidateAssignEmail.
    ''' </summary>
    Public Sub buttonAssignToMatter_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Email, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        If ThisAddIn.AddinActive Then
            If OutlookEmail.ValidateAssignEmail(control.Context) Then
                ' Passes True here, while every task caller passes False, so the window is opened
                ' in its email mode.
                Dim matterOutput As AssignToMatter.AssignToMatterOutput = CallAssignToMatterWindow(control, True)

                If matterOutput IsNot Nothing Then
                    ' The rename and the assignment are checked separately. A result with a
                    ' DocumentName but a blank MatterId renames the email without assigning it.
                    If Not String.IsNullOrWhiteSpace(matterOutput.DocumentName) Then
                        OutlookEmail.RenameEmail(control.Context, matterOutput.DocumentName)
                    End If
                    If Not String.IsNullOrWhiteSpace(matterOutput.MatterId) Then
                        ' New Guid throws FormatException if MatterId is not GUID text, and
                        ' nothing in this method catches it.
                        OutlookEmail.AssignEmailToMatter(control.Context, New Guid(matterOutput.MatterId), matterOutput.MatterFileNumber, matterOutput.FolderId, matterOutput.ExcludedEmailAttachments, matterOutput.IsBillable)
                        Exit Sub
                    End If
                End If
            End If
        Else
            ' If the add-in is not active, the user only sees this critical box and no email is
            ' touched.
            MsgBox(My.Resources.InitialiseFailure, MsgBoxStyle.Critical, "LEAP")
        End If
    End Sub

#End Region

#Region "Tasks"

    ''' <summary>
    ''' No event is sent and there is no error handling, so any exception from the launcher
    ''' propagates.
    ''' </summary>
    Public Sub buttonCreateTaskWrite_Click(control As IRibbonControl)
        InterfaceToUI.LaunchOutlookInsertDocumentForTask(control.Context.CurrentItem)
    End Sub

    ''' <summary>
    ''' Launch the add/remove matter window
    ''' </summary>
    ''' <param name="control"></param>
    ''' <remarks></remarks>
    Public Sub buttonSaveToMatter_Click(control As IRibbonControl)
        ' One Try wraps the whole flow, so a failure anywhere, including the SuperDiary checks, is
        ' logged, shown to the user, and skips ConfigureRibbon.
        Try
            Dim enableTask As Boolean = True
            ' Items that are not SuperDiary items skip both checks, so enableTask stays True for
            ' them.
            If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(control.Context.CurrentItem) Then
                'For SuperDiary Tasks, If Office365 is enabled, then check for the proper user consent
                If BrilaTro.My.AutomationSettings.GraphApiEnabled Then
                    ' Consent is required only when GraphApiEnabled is set; otherwise this step
                    ' leaves enableTask True.
                    enableTask = BrilaTro.SuperDiary.SuperDiary.HasUserConsent()
                End If

                'Check if the default mailbox is same as what is linked
                If enableTask Then
                    ' The mailbox comparison runs only if consent passed, so a missing consent
                    ' stops the flow before the mailbox is queried.
                    enableTask = BrilaTro.SuperDiary.SuperDiary.IsDefaultMailboxAndLinkedEmailTheSame(olFolderTasks)
                End If
            End If

            If enableTask Then
                _logger.Debug("Launching LEAP assign to matter screen")
                Dim matterOutput As AssignToMatter.AssignToMatterOutput = CallAssignToMatterWindow(control, False)

                ' If the window is cancelled (Nothing) or returns a blank MatterId, the task is
                ' left unchanged, but the event below is still sent.
                If matterOutput IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(matterOutput.MatterId) Then
                    OutlookTask.AssignToMatter(control.Context.CurrentItem, matterOutput.MatterId, matterOutput.MatterFileNumber)
                End If

                'Send event to Google
                Try
                    ' Unlike the other handlers, the event is sent after the window closes, and
                    ' only on the enabled path.
                    SendEventNameToGoogle(control.Id, OutlookObjectType.Task, Nothing)
                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                End Try
            Else
                System.Windows.MessageBox.Show("Unable to save to matter. Please make sure this account is the same as the account linked to LEAP")
            End If

            ' Runs on both the enabled and refused paths, so the ribbon is refreshed even when the
            ' user only saw the message.
            ConfigureRibbon()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

    ''' <summary>
    ''' Uses two separate Try blocks so an event failure cannot stop ShowTaskInMatter.
    ''' ConfigureRibbon sits outside both, so it runs even after an error.
    ''' </summary>
    Public Sub buttonShowTaskInMatter_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Other, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Try
            OutlookTask.ShowTaskInMatter(control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
        ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' Unlike buttonSaveToMatter_Click, there is no Graph consent check; SuperDiary items only need
    ''' the mailbox match.
    ''' </summary>
    Public Sub buttonChangeMatter_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Task, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Try
            Dim enableTask As Boolean = True
            If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(control.Context.CurrentItem) Then
                'Check if the default mailbox is same as what is linked
                enableTask = BrilaTro.SuperDiary.SuperDiary.IsDefaultMailboxAndLinkedEmailTheSame(olFolderTasks)
            End If

            If enableTask Then
                Dim matterOutput As AssignToMatter.AssignToMatterOutput = CallAssignToMatterWindow(control, False)

                ' A cancelled window or blank MatterId leaves the existing matter assignment as it
                ' was.
                If matterOutput IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(matterOutput.MatterId) Then
                    OutlookTask.AssignToMatter(control.Context.CurrentItem, matterOutput.MatterId, matterOutput.MatterFileNumber)
                End If
            Else
                System.Windows.MessageBox.Show("Unable to change matter. Please make sure this account is the same as the account linked to LEAP")
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
        ConfigureRibbon()
    End Sub

    ''' <summary>
    ''' Removes the matter details directly, without opening the assign window, once the same
    ''' mailbox check as change-matter passes.
    ''' </summary>
    Public Sub buttonRemoveFromMatter_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Task, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Try
            Dim enableTask As Boolean = True
            If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(control.Context.CurrentItem) Then

                'Check if the default mailbox is same as what is linked
                enableTask = BrilaTro.SuperDiary.SuperDiary.IsDefaultMailboxAndLinkedEmailTheSame(olFolderTasks)
            End If

            If enableTask Then
                OutlookTask.TaskRemoveMatterDetails(control.Context.CurrentItem)
            Else
                System.Windows.MessageBox.Show("Unable to remove from matter. Please make sure this account is the same as the account linked to LEAP")
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
        ConfigureRibbon()

    End Sub

    ''' <summary>
    ''' An event failure here is swallowed without logging. This handler does not call
    ''' ConfigureRibbon afterwards.
    ''' </summary>
    Public Sub buttonTaskDueDates_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Task, Nothing)

        Catch ex As Exception

        End Try
        Try
            OutlookTask.TaskSetDueDate(control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub


    ''' <summary>
    ''' Same shape as the due-date handler: event errors are silently ignored, and time-entry errors
    ''' are logged and shown.
    ''' </summary>
    Public Sub buttonTaskTimeEntry_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Task, Nothing)

        Catch ex As Exception

        End Try
        Try
            OutlookTask.TaskAddTimeEntry(control.Context.CurrentItem)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub

    ''' <summary>
    ''' SuperDiary items go to CreateSDDocument and all other items go to TaskCreateDocument.
    ''' Neither call is inside a Try.
    ''' </summary>
    Public Sub buttonTaskButtonNewDocument_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Task, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Dim checker As New SuperDiaryChecker(New SuperDiaryOutlookItem(control.Context.CurrentItem))
        If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(control.Context.CurrentItem) Then
            OutlookTask.CreateSDDocument(control.Context.CurrentItem)
        Else
            OutlookTask.TaskCreateDocument(control.Context.CurrentItem)
        End If

    End Sub

    ''' <summary>
    ''' No event is sent. ConfigureRibbon is inside the Try, so the ribbon is refreshed only when
    ''' ToggleBillable succeeds.
    ''' </summary>
    Public Sub buttonToggleTaskBillable_Click(control As IRibbonControl)
        Try
            OutlookTask.ToggleBillable(control.Context.CurrentItem)
            ConfigureRibbon()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

    End Sub
#End Region

#Region "Email Properties Billable"

    ''' <summary>
    ''' This and toggleEmailBillable_Click call the same helper with the current item, so both
    ''' controls behave the same way.
    ''' </summary>
    Public Sub toggleEmailBillableMail_Click(control As IRibbonControl)
        OutlookEmail.ShowEmailProperties(control.Context.CurrentItem)
    End Sub

    Public Sub toggleEmailBillable_Click(control As IRibbonControl)
        OutlookEmail.ShowEmailProperties(control.Context.CurrentItem)
    End Sub

    ''' <summary>
    ''' Opens task properties with no event and no error handling.
    ''' </summary>
    Public Sub buttonTaskProperties_Click(control As IRibbonControl)
        OutlookTask.ShowTaskProperties(control.Context.CurrentItem)
    End Sub

#End Region

#Region "Precedent"

    ''' <summary>
    ''' Only the event call is guarded; errors from SaveAndClosePrecedent propagate out of the
    ''' callback.
    ''' </summary>
    Public Sub buttonReturnToNormalMessage_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Other, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        OutlookEmail.SaveAndClosePrecedent(control.Context.CurrentItem)

    End Sub

    ''' <summary>
    ''' Same pattern as return-to-normal, but it cancels the precedent instead of saving it.
    ''' </summary>
    Public Sub buttonCancelPrecedent_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Other, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        OutlookEmail.CancelPrecedent(control.Context.CurrentItem)

    End Sub

    Public Sub insertMergeField_Click(control As IRibbonControl)
        Try
            SendEventNameToGoogle(control.Id, OutlookObjectType.Other, Nothing)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        ' CType throws InvalidCastException if the current item is not a MailItem, and nothing
        ' here catches it.
        ThisAddIn.ShowInsertField(CType(control.Context.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem))
    End Sub

#End Region

End Class
