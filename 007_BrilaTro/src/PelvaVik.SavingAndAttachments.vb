Imports ElriZa.Robin.Facade
Imports ElriZa.Robin.ModifyPrecedent
Imports ElriZa.Services.Utils
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.OfficeApplications.Outlook.Emails

Partial Public Class PelvaVik
    Implements IDisposable, IMatterContactsOutlookItem

    ''' <summary>
    ''' Displays a dialog that allows the user to select which attachments they
    ''' want to insert into the body of the email.
    ''' </summary>
    ''' <param name="oAttachmentFormat">The format they want the attachments inserted as.</param>
    ''' <remarks></remarks>
    Public Sub ShowAttachmentsForm(oAttachmentFormat As FileRequest.FileRequestFormat)
        ' Declared outside the Try so the cleanup after the Finally can dispose whatever was
        ' created, even after an early Exit Try or an exception.
        Dim oAttachmentsForm As fAttachments = Nothing
        Dim oFileRequest As FileRequest = Nothing
        ' Collects the temporary output directory and starts deleting it only after the Finally,
        ' once files are attached.
        Dim oDeletor As New Deletetor

        Try
            If Not IsMatterBased Then
                MsgBox($"This email isn't associated with a {My.AutomationSettings.ApplicationName} Matter.", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                Exit Try
            End If
            ' With the local source the document list for this matter has to exist on disk.
            ' Without it the user is told and the form is not shown.
            If My.AutomationSettings.DocListSource = 0 Then
                If Not My.FilePaths.FilePaths.DocListXML(MatterGUID.ToString).Exists Then
                    MsgBox("Attachment Source is set to 'Local'. " & String.Format(My.Resources.Resources.ExceptionMessageNotSubscribedToMatter, My.Matters.MatterInformation.GetMatterFileNumber(MatterGUID), My.AutomationSettings.ApplicationName), MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                    Exit Try
                End If
            End If

            oAttachmentsForm = New fAttachments
            oAttachmentsForm.AttachmentFormat = oAttachmentFormat
            oAttachmentsForm.MatterGUID = Me.MatterGUID
            oAttachmentsForm.LEAPSource = Me.Source
            If oAttachmentsForm.ShowDialog() = DialogResult.OK Then
                Tools.StatusForm.StatusFormShow("Preparing attachments. Please Wait ...")
                oFileRequest = New FileRequest(Me.MatterGUID)

                Dim displayNames As List(Of String) = InsertAttachment.GetDisplayNameListFromShareCorrespondence(oAttachmentsForm.Attachments)
                ' An empty list sends control to the catch, which logs and shows the error, and
                ' nothing is attached.
                If Not displayNames.Any() Then
                    Throw New BrilaTroException("Failed to add attachments to email", New Exception("GetDisplayNameList returned empty list"))
                End If

                oFileRequest.OutputFormat = oAttachmentFormat
                oFileRequest.AddSecurity = oAttachmentsForm.cmdLock.Checked
                oFileRequest.CombinedPDF = oAttachmentsForm.chkCombined.Checked
                oFileRequest.CombinePDFName = oAttachmentsForm.CombinedPDF.Name

                ' Only the first RecordId child of each selected element is requested, and an
                ' element with none adds Nothing.
                For Each element As XElement In oAttachmentsForm.Attachments
                    oFileRequest.InputRecords.Add(element.Elements("RecordId").FirstOrDefault)
                Next

                ' Registered before GetFiles so the output directory is queued for deletion even
                ' if fetching fails.
                oDeletor.AddDirectory(oFileRequest.OutputDirectory.FullName)

                If oFileRequest.GetFiles(True, False) = LEAPFunctionResult.Success Then
                    If oAttachmentFormat <> FileRequest.FileRequestFormat.Original Then
                        ' A combined PDF yields one file, so the per-document names are replaced
                        ' by the single combined name.
                        If oFileRequest.CombinedPDF Then
                            displayNames.Clear()
                            displayNames.Add(oFileRequest.CombinePDFName)
                        End If
                        InsertAttachment.RenameFilesAndAttach(Me.MailItem, oFileRequest, displayNames)
                    Else
                        ' Pairs each returned file with the display name at the same index, so the
                        ' order of ReturnedFiles decides which name each file gets.
                        Dim i As Integer = 0
                        For Each sFilePath As String In oFileRequest.ReturnedFiles
                            Dim displayname = displayNames(i)
                            Me.MailItem.Attachments.Add(sFilePath, , , displayname)
                            i += 1
                        Next
                    End If
                End If
            End If
        Catch ex As System.Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            Tools.StatusForm.StatusFormHide()
            ' Runs on every path, including the early exits, so focus goes back to the email
            ' window.
            Me.MailItem.Application.ActiveInspector.Activate()
        End Try

        'Call the delete method
        oDeletor.Start()

        If Not IsNothing(oAttachmentsForm) Then
            oAttachmentsForm.Dispose()
            oAttachmentsForm = Nothing
        End If
        If Not IsNothing(oFileRequest) Then
            oFileRequest.Dispose()
            oFileRequest = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Saves/closes an email that is opened as a Precedent.
    ''' </summary>
    ''' <returns>Success/Failure.</returns>
    ''' <remarks></remarks>
    Public Function SaveAndClosePrecedent() As LEAPFunctionResult
        Dim oWordDoc As Object = Nothing
        Dim iResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            oWordDoc = GetWordDocumentObject()
            If IsPrecedent Then
                ' When the check returns True the save is abandoned: the flag makes the check run
                ' again when the email closes, and the result stays Failure.
                If OutlookFieldIntegrityCheck.FieldIntegrityCheck(Me) Then
                    CheckFieldsOnClosing = True
                    Exit Try
                End If
                ' Field codes are switched off before the template is saved, because ToggleFields
                ' merges when codes are shown.
                If ShowFieldCodes Then
                    ToggleFields()
                End If
                If Me.ForceRenameDocument Then
                    Dim sNewName As String = String.Empty
                    ' A True return abandons the save with Failure. Otherwise the name entered
                    ' replaces the document name.
                    If OutlookInterfaceToUI.LaunchRenameDocument(Me, sNewName) Then
                        Exit Try
                    Else
                        Me.Name = sNewName
                    End If
                End If
                If Me.UpdateWarning Then
                    Dim oPrecedentService As UIApplicationFacadeService = New UIApplicationFacadeService
                    Dim oModifyOutput As ModifyPrecedentInput = New ModifyPrecedentInput
                    oModifyOutput.WindowTitle = My.AutomationSettings.ApplicationName
                    oModifyOutput.UpdateWarning = Me.UpdateWarning
                    Dim exportInput = oPrecedentService.ShowModifyPrecedentDialog(oModifyOutput)
                    ' A Nothing result abandons the save. Otherwise the reason entered is kept as
                    ' the change reason.
                    If exportInput Is Nothing Then
                        Exit Try
                    Else
                        PrecedentChangeReason = exportInput.ChangeReason
                    End If
                End If
                oWordDoc.Fields.Update()
            End If

            ' Reached for non-precedent emails too. The mail item is written as an Outlook
            ' template at PrecedentPath.
            TrySaveAs(m_oMailItem, Me.PrecedentPath.FullName, Microsoft.Office.Interop.Outlook.OlSaveAsType.olTemplate)
            'Send XML to notify other computers of change
            OutlookLeapMarkup.SendLEAPSaveAndCloseDocumentXML(Me)
            ' Set just before Close so close handlers can see a close under way. The Finally
            ' clears it whether Close succeeds or throws.
            CloseInProgress = True
            ' The template file is already written, so the open item is closed without saving
            ' again.
            Me.MailItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
            iResult = LEAPFunctionResult.Success
        Catch ex As System.Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            CloseInProgress = False
            oWordDoc = Nothing
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Saves an email and all its attachments to the specified directory. The attachment names are the record identifiers.
    ''' </summary>
    ''' <param name="oDirectory">The directory to save the message and attachments to.</param>
    ''' <param name="dAttachments">A dictionary containing a list of attachments by Record Identifer.</param>
    ''' <param name="oUniqueMessageFile">The fileinfo of the message file.</param>
    ''' <param name="olSaveType">The format to save the message in.</param>
    ''' <param name="bSaveAttachmentsToFile">The flag of whether to save the attachments to file or not</param>
    ''' <returns>Success/Failure.</returns>
    ''' <remarks></remarks>
    Public Function SaveMessageAndAttachments(oDirectory As IO.DirectoryInfo,
                                              ByRef dAttachments As Dictionary(Of String, String),
                                              oUniqueMessageFile As IO.FileInfo,
                                              olSaveType As Integer,
                                              bSaveAttachmentsToFile As Boolean) As LEAPFunctionResult

        ' Failure is never returned from here: any exception is wrapped and rethrown, so callers
        ' get either Success or an exception.
        Dim iResults As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim collLEAPAttachments As List(Of LEAPAttachment) = New List(Of LEAPAttachment)
        Try
            '354083 - correctly inspect linked attachments in the case there
            'exist Embedded MSG attachments and Modern UX and classic pane on - linked attachments canNOT be inspected correct from within
            'Easiest way to inspect all attachments of an email is: saving the email and from there inspect back all attachments

            'setting the external message flag surpresses events
            IsExternalMessage = True

            'Work on email:
            'Saving mail item
            TrySaveMailItem(m_oMailItem)

            ' Attachment references are built on first use and reused after that.
            If IsNothing(Me.LEAPAttachments) Then
                Me.CreateAttachmentReferences()
            End If

            ' If any attachment is marked as encrypted email, the message found by that
            ' attachment's ParentEntryId through the RDO session is saved instead of the safe mail
            ' item.
            Dim encryptedAttachment As LEAPAttachment = (From attachment As LEAPAttachment In Me.LEAPAttachments Where attachment.IsEmailEncrypted).FirstOrDefault
            If Not encryptedAttachment Is Nothing Then

                Dim RDFFileObject = OfficeApplications.Outlook.Outlook.RDOSession.GetMessageFromID(encryptedAttachment.ParentEntryId)
                RDFFileObject.SaveAs(oUniqueMessageFile.FullName, olSaveType)
            Else
                Me.SafeMailItem.SaveAs(oUniqueMessageFile.FullName, olSaveType)
            End If

            _logger.Debug("SendMessageEmailAssignedToMatter: " & oUniqueMessageFile.FullName)

            'Work on attachments:
            collLEAPAttachments = (From oRecord As LEAPAttachment In Me.LEAPAttachments Where oRecord.SaveToMatter).ToList

            'Record iteration order is reversed so that we can count down to 1 and use the index number to make the file name unique
            'without repetition, this creates error free unique file names avoiding false 'duplicate' files.
            For i As Integer = collLEAPAttachments.Count To 1 Step -1
                ' i runs from Count down to 1 and gives the name its prefix, so with three
                ' attachments the third is named "3.Report.pdf" for name "Report" and extension
                ' ".pdf".
                Dim oLEAPAttachment As LEAPAttachment = collLEAPAttachments(i - 1)
                'Attachment name includes name and extension but if the attachment item doesn't have the extension the name will do and we add the correct extension from the type
                'Without the extension, the picture exensions are lost and need to be searched in our picture repository
                'So Attachment.name must be used and not Attachment.filename
                Dim attName As String = oLEAPAttachment.AttachmentName
                Dim extension As String = oLEAPAttachment.AttachmentExtension

                'When iterating through the recordid.Extension and not expanding the extension, the extension is lost so we need to separate the file name from the extension and remove the invalid chars from the file name and reconstruct the attachment name again
                Dim nameWithoutExtension As String = attName
                ' The extension is stripped only when the name ends with it, so it is not doubled
                ' when it is appended again below.
                If (attName.EndsWith(extension)) Then
                    nameWithoutExtension = IO.Path.GetFileNameWithoutExtension(attName)
                End If

                Dim OutlookAttachmentName As String = BrilaTro.Tools.FileSystem.FileSystem.RemoveInvalidCharsFromFilename(nameWithoutExtension, "_"c)

                Dim DictionaryValue As String = String.Format("{0}.{1}{2}", i, OutlookAttachmentName, extension)

                If bSaveAttachmentsToFile Then
                    ' On disk the file is named by record identifier plus extension, and the
                    ' display name is kept as the dictionary value.
                    Dim sAttachmentPath As String = oLEAPAttachment.Identifer.ToString & oLEAPAttachment.AttachmentExtension.ToString

                    Dim app As Object = oLEAPAttachment.RedemptionAttachmentItem
                    Dim attachment As Microsoft.Office.Interop.Outlook.Attachment = oLEAPAttachment.ActualAttachment

                    If Not app Is Nothing Then
                        ' The "\\?\" prefix lets the path go past the usual Windows path length
                        ' limit. The Redemption item is used before the Outlook attachment.
                        app.SaveAsFile("\\?\" & IO.Path.Combine(oDirectory.FullName, sAttachmentPath))

                    ElseIf Not attachment Is Nothing Then
                        attachment.SaveAsFile("\\?\" & IO.Path.Combine(oDirectory.FullName, sAttachmentPath))

                    Else
                        ' Attachments with neither object are skipped and get no dictionary entry.
                        Continue For
                    End If

                    ' Dictionary.Add throws on a duplicate key, so two attachments with the same
                    ' identifier and extension send the whole save to the catch.
                    dAttachments.Add(sAttachmentPath, DictionaryValue)

                Else
                    ' Without saving files, the key is the bare identifier and the value the
                    ' cleaned original name, with no index prefix.
                    dAttachments.Add(oLEAPAttachment.Identifer.ToString, BrilaTro.Tools.FileSystem.FileSystem.RemoveInvalidCharsFromFilename(oLEAPAttachment.AttachmentName, "_"c))
                End If
            Next

            'Resetting the external message flag
            IsExternalMessage = False
            'Calling save again
            TrySaveMailItem(m_oMailItem)

            iResults = LEAPFunctionResult.Success

        Catch ex As System.Exception
            IsExternalMessage = False
            'don't pop up an error to the user, rethrow the error to the caller to handle it
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        collLEAPAttachments = Nothing

        _logger.Debug(String.Format("SaveMessageAndAttachments: {0}", iResults))
        Return iResults
    End Function

    ''' <summary>
    ''' Saves an email.
    ''' </summary>
    ''' <param name="oDirectory">The directory to save the message and attachments to.</param>
    ''' <param name="olSaveType">The format to save the message in.</param>
    ''' <returns>Success/Failure.</returns>
    ''' <remarks></remarks>
    Public Function SaveMessage(oDirectory As IO.DirectoryInfo, oUniqueMessageFile As IO.FileInfo, olSaveType As Integer) As LEAPFunctionResult
        ' As above, Failure is never returned: exceptions are wrapped and rethrown.
        Dim iResults As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            '354083 - correctly inspect linked attachments in the case there exist Embedded MSG attachments and Modern UX and classic pane on - linked attachments canNOT be inspected correct from within
            'Easiest way to inspect all attachments of an email is: saving the email and from there inspect back all attachments

            'setting the external message flag surpresses events
            IsExternalMessage = True

            'Save mail item
            TrySaveMailItem(m_oMailItem)

            Me.SafeMailItem.SaveAs(oUniqueMessageFile.FullName, olSaveType)

            _logger.Debug("SaveMessage: " & oUniqueMessageFile.FullName)

            'Resetting the external message flag
            IsExternalMessage = False
            'Calling save again
            TrySaveMailItem(m_oMailItem)

            iResults = LEAPFunctionResult.Success

        Catch ex As System.Exception
            IsExternalMessage = False
            'don't throw up an error, let the caller handle it
            Throw New BrilaTroException(ex.Message, ex)

        End Try
        _logger.Debug($"SaveMessage: {iResults}")
        Return iResults

    End Function


    ''' <summary>
    ''' Updates the message body.
    ''' </summary>
    ''' <param name="oXML">The XML fragment.</param>
    ''' <returns>Success/Failure.</returns>
    ''' <remarks></remarks>
    Public Function Update(oXML As XElement) As LEAPFunctionResult
        Dim iResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            ' Elements(...).Value is Nothing when the element is missing, which the null check
            ' covers. When InsertField returns True, the merge is skipped and the result stays
            ' Failure.
            If Not String.IsNullOrEmpty(oXML.Elements("Insert_Field_Name").Value) Then
                If InsertField(oXML.Elements("Insert_Field_Name").Value) Then Exit Try
            End If

            iResult = Merge()
        Catch ex As System.Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return iResult
    End Function


    Public Function ToggleFields() As LEAPFunctionResult
        Dim oWordDoc As Object = Nothing
        Dim iResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            oWordDoc = GetWordDocumentObject()
            ' Showing codes sets ShowCodes and updates every field, while hiding them runs Merge
            ' instead.
            If Not Me.ShowFieldCodes Then
                For Each oField As Object In oWordDoc.Fields
                    oField.ShowCodes = True
                    oField.Update()
                Next
            Else
                Me.Merge()
            End If

            ' The flag flips only after either branch succeeds, so on an exception it keeps its
            ' old value.
            Me.ShowFieldCodes = Not Me.ShowFieldCodes
            iResult = LEAPFunctionResult.Success
        Catch ex As System.Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            If Not IsNothing(oWordDoc) Then
                ' Releases the COM reference now rather than waiting for garbage collection.
                ElriZa.Services.Utils.ComObjects.Release(oWordDoc)
                oWordDoc = Nothing
            End If
        End Try
        Return iResult
    End Function

    Public Sub CreateAttachmentReferences()
        Try
            ' The list is replaced, not appended to, and embedded attachments are left out. If an
            ' exception occurs mid-loop, the list is set back to Nothing.
            LEAPAttachments = New List(Of LEAPAttachment)
            For Each oRecord As Object In Me.MailItem.Attachments
                Dim LEAPAttachment As New LEAPAttachment(oRecord)
                If Not LEAPAttachment.EmbeddedAttachment Then
                    Me.LEAPAttachments.Add(LEAPAttachment)
                End If
            Next
        Catch ex As System.Exception
            LEAPAttachments = Nothing
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Public Function ReturnRecipientAddress(oRecipient As Object) As String
        Dim sSMTP As String = String.Empty
        Try
            'Me.Recipients(x).Address - for internal contacts will look like an Exchange X.500 address (/o=ExchangeLabs/ou=.../cn=Recipients/cn=...)
            'So only return the smtp address from this property:

            sSMTP = oRecipient.Address
            ' If this lookup throws, the Address value set above is returned. If both fail, the
            ' result is an empty string.
            sSMTP = oRecipient.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E")

        Catch ex As System.Exception
            _logger.Error(ex, Nothing)
            'just log the issue, but return the string
        End Try
        Return sSMTP
    End Function

    Public Sub CancelDraft(bSendMessage As Boolean, _
                            Optional bPromptToSave As Boolean = False, _
                            Optional bMoveAfterClose As Boolean = False, _
                            Optional ByRef bCancel As Boolean = False, _
                            Optional isClosing As Boolean = False)
        Dim bSelectedNo As Boolean = False
        Dim sEmailTitle As String = Me.Name
        Try


            'HACK - If its passed to Acrobat for sending etc, then DO NOTHING
            If Me.FrontEndExternalMessage Then Exit Sub

            If Not String.IsNullOrEmpty(Me.MailItem.Subject) Then sEmailTitle = Me.MailItem.Subject
            ' The title falls back from the subject to Name, and then to "Untitled - Message".
            If String.IsNullOrEmpty(sEmailTitle) Then sEmailTitle = "Untitled - Message"
            If bPromptToSave Then
                Dim oResult As MsgBoxResult = MsgBox(String.Format("Save changes to '{0}'?", sEmailTitle), MsgBoxStyle.YesNoCancel + MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                ' Cancel sets bCancel for the caller. Yes saves, renames and closes through
                ' CloseDraftEmail and leaves bSelectedNo False, so the discard below is skipped. A
                ' failed rename exits with the draft still open. No sends the cancel notice and
                ' then discards.
                Select Case oResult
                    Case MsgBoxResult.Cancel
                        bCancel = True
                        Exit Sub
                    Case MsgBoxResult.Yes
                        'Save the message first
                        TrySaveMailItem(m_oMailItem)
                        If Not (Me.RenameDraftEmail(True) = LEAPFunctionResult.Failure) Then
                            OutlookLeapMarkup.SendLEAPSaveDraftXML(Me, True, Nothing, False, True)
                            Me.CloseDraftEmail(isClosing)
                        Else
                            Exit Sub
                        End If

                    Case MsgBoxResult.No
                        OutlookLeapMarkup.SendLEAPCancelDraftXML(Me)
                        bSelectedNo = True
                End Select
            Else
                ' Without a prompt the draft is discarded without asking.
                bSelectedNo = True 'Closing event
            End If
            ' Set on every path that reaches here, including Yes, and not reset in this method.
            Me.CloseInProgress = True 'work around for InspectorCloseEventPublisher.InspectorClose double calling cancel draft, causing an error.
            If bSelectedNo = True Then Me.MailItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
        Catch ex As System.Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Public Sub RequestUpdate()
        Try
            If Not My.AutomationSettings.ApplicationRunning(True, "Update") Then Exit Sub
            ' An email with no fields has nothing to update, so no update message is sent.
            If Me.GetWordDocumentObject.Fields.Count = 0 Then
                MsgBox(My.Resources.Resources.MessageEmailContainsNoFields, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                Exit Sub
            End If
            OutlookEmail.OutlookActionInProgress(EmailEvents.UpdateEmail) = True 'so we don't have to delete an empty email
            OutlookLeapMarkup.SendUpdateEmailMessgae(Me)
        Catch ex As System.Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub
End Class
