' Carries out the email-level actions for one mail item: saving it as a draft, creating a time
' entry, assigning it to a matter, opening the matter, handing the document to the front end, and
' converting legacy or user properties. Results leave by three routes: markup and XML through
' OutlookLeapMarkup, a JSON command over the pipe communication service, and an XML file written
' to the automation output path. The methods share state on the instance, chiefly MailBoxType,
' NotSavedToFrontEnd, FrontEndReplyOrForward, the time recording stopwatches and the in-progress
' action flag that drives the toolbar. Order matters between them: AssignToMatter marks drafts as
' NotSavedToFrontEnd, and SaveNewTimeEntry then runs SaveDraft before it sends the time entry XML.
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Contracts.PipeCommunication
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Communication
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports Newtonsoft.Json.Linq

Partial Public Class PelvaVik
    Implements IDisposable, IMatterContactsOutlookItem

#Region "***** Save Draft *****"

    ''' <summary>
    ''' Save the current email, but not send
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveDraft(bCancelDraft As Boolean, Optional bForceRename As Boolean = True)
        Try
            Me.MailBoxType = LEAPMailboxType.Draft
            ' The action flag is set before the toolbar event is raised, so the handler sees
            ' SaveDraft as the current action. The Finally block sets it back to None and raises
            ' the event again, which also covers the early Exit Sub paths.
            OutlookEmail.OutlookActionInProgress(True) = EmailEvents.SaveDraft

            OutlookEmail.RaiseEventEnableDisableToolbar(MailItem)

            'save standard details and obvolio markup
            Me.TrySaveMailItem(m_oMailItem)

            ' The returned object is not used. The call waits until the inspector's Word editor is
            ' available, and if it never arrives the exception lands in the Catch, so nothing is
            ' renamed or sent.
            GetWordDocumentObject()

            'merge if necessary and set field codes
            If Not IsNothing(Me.MergeFilePath) Then
                ' A result other than Success sets CheckFieldsOnClosing and ends the save before
                ' the rename, the time fragment and the markup send. Fields that are showing as
                ' codes are toggled back before the save continues.
                Dim oResult = OutlookFieldIntegrityCheck.FieldIntegrityCheck(Me)
                If oResult <> LEAPFunctionResult.Success Then
                    CheckFieldsOnClosing = True
                    Exit Sub
                Else
                    If Me.ShowFieldCodes Then
                        Me.ToggleFields()
                    End If
                End If
            End If

            'set the name of the draft document
            If (Me.RenameDraftEmail(bForceRename) = LEAPFunctionResult.Failure) Then
                ' A failed rename ends the save quietly, with no message. The Finally block still
                ' clears CloseInProgress and the toolbar state.
                Exit Sub
            End If

            ' The current active time fragment is recorded before SendLEAPSaveDraftXML, so it is
            ' part of what the draft save sends.
            AddActiveTimeFragment()

            'send active time, notifications and document details to the front end - draft

            OutlookLeapMarkup.SendLEAPSaveDraftXML(Me, bCancelDraft, Nothing, False, True)

            'close the draft email - the actions are completed.
            If bCancelDraft Then
                ' The draft is closed only when the caller asks for it. SaveNewTimeEntry passes
                ' False here, so the email stays open for its own send.
                Me.CloseDraftEmail(False)
            End If

            If Me.FrontEndReplyOrForward Then
                Me.FrontEndReplyOrForward = False
            End If

            ' These flags are cleared only after the markup has been sent. Any earlier exit leaves
            ' NotSavedToFrontEnd set, and SaveNewTimeEntry will then try the draft save again.
            If Me.NotSavedToFrontEnd Then
                Me.NotSavedToFrontEnd = False
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            CloseInProgress = False
            OutlookEmail.OutlookActionInProgress(True) = EmailEvents.None
            OutlookEmail.RaiseEventEnableDisableToolbar(MailItem)
        End Try
    End Sub

#End Region

#Region "***** Save TimeEntry *****"

    ''' <summary>
    ''' Save a New Timeentry on the server
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveNewTimeEntry(Optional sendEmail As Boolean = False)
        ' The result starts as Failure, and every Exit Try leaves it that way. The closing message
        ' therefore appears for no recipients, a missing time recording object, a failed XML send
        ' or an exception.
        Dim result = LEAPFunctionResult.Failure

        Try
            'At this stage we have not got a valid TimeEntry object.
            'We have not confirmed any details, but we need at least one recipient.

            'make sure that we have at least one recipient
            If Me.MailItem.Recipients.Count = 0 Then
                MsgBox($"We need to know who to send this to. Make sure you enter at least one name.",
                       MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                Exit Try
            End If

            If IsNothing(m_oTimeRecording) Then
                _logger.Debug("TimeEntry object is nothing - cannot perform save")
                Exit Try
            End If

            'stop TimeRecording
            If m_oTimeRecording.IsRunning Then
                m_oTimeRecording.Stop()
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording STOPPED for ""{1}"": {2}", DateTime.Now, Me.Name, m_oTimeRecording.Elapsed))
            Else
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording already stopped ""{1}"": {2}", DateTime.Now, Me.Name, m_oTimeRecording.Elapsed))
            End If

            'stop active recording
            If ActiveTimeStopwatch.IsRunning Then
                ActiveTimeStopwatch.Stop()
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email ActiveTime Recording STOPPED for ""{1}"": {2}", DateTime.Now, Me.Name, ActiveTimeStopwatch.Elapsed))
                ' A fragment is added only when the active stopwatch was still running. A
                ' stopwatch that had already stopped adds no fragment here.
                AddActiveTimeFragment()
            Else
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email ActiveTime Recording already stopped ""{1}"": {2}", DateTime.Now, Me.Name, ActiveTimeStopwatch.Elapsed))
            End If


            If My.AutomationSettings.SkipSavingDraftOnTimeAndSend = False Then
                'Save the email to save the time recording data and the lawconect markup
                Me.TrySaveMailItem(m_oMailItem)
            End If

            ' The subject becomes the name only when the name is empty and the user has not
            ' renamed the item. This name also appears in the failure message at the end.
            If String.IsNullOrEmpty(Me.Name) AndAlso Not Me.IsRenamed Then
                Me.Name = Me.MailItem.Subject
            End If

            'We need to save to draft folder first (because it replaces any \r with \n)
            'so all email details (body, subject) need to preferably straight from the 
            'backend
            If Me.NotSavedToFrontEnd Then
                ' bCancelDraft False keeps the email open so it can still be sent below.
                ' bForceRename False leaves the existing name alone.
                Me.SaveDraft(False, bForceRename:=False)
                Threading.Thread.Sleep(3000)
            End If

            If OutlookLeapMarkup.SendSaveNewTimeEntryXML(Me) = LEAPFunctionResult.Failure Then
                Exit Try
            End If

            ' Restart is reached only after the time entry XML succeeded.
            Me.TimeEntry.Restart()

            Tools.Toolbox.BringToFront()

            If sendEmail Then
                ' The email is sent last, and only on request. Any failure above leaves the email
                ' unsent.
                Me.MailItem.Send()
            End If
            result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        'message displayed should default to Information box
        If result = LEAPFunctionResult.Failure Then
            ' This check sits outside the Try, so an exception shows this message after the
            ' unexpected-error dialog.
            MsgBox($"Could not create time entry for '{Me.Name}'.", MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
        End If

        _logger.Debug($"SaveNewTimeEntry: {result}")

    End Sub

#End Region

#Region "***** Assign to Matter *****"

    ''' <summary>
    ''' Returns Nothing, not an empty list, when ObvoLioShareRecipients is Nothing. Matching uses
    ''' Is, so only the same recipient object counts as already present. For example, with three
    ''' recipients of which one object is in the share list, two are returned.
    ''' </summary>
    Public Function FindNewRecipients() As List(Of Microsoft.Office.Interop.Outlook.Recipient)
        Dim oReturnValue As List(Of Microsoft.Office.Interop.Outlook.Recipient) = Nothing

        Try
            ' we need to take out those that are already in the list
            If Not Me.ObvoLioShareRecipients Is Nothing Then
                oReturnValue = New List(Of Microsoft.Office.Interop.Outlook.Recipient)
                For Each oRecipient In MailItem.Recipients
                    If Not Me.ObvoLioShareRecipients.Where(Function(check) check Is oRecipient).FirstOrDefault Is Nothing Then
                        'already in list so dont add
                    Else
                        oReturnValue.Add(oRecipient)
                    End If
                Next
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oReturnValue
    End Function

#End Region

#Region "***** Remove Leap Property *****"

    Public Function RemoveLEAPProperty(ByVal propertyName As String) As Object

        ' Any error from deleting the property or saving the item is ignored, and the save is
        ' still attempted after a failed delete.
        On Error Resume Next
        m_oLEAPProperty.DeleteProperty(propertyName) 'Remove the property
        Me.TrySaveMailItem(m_oMailItem)

    End Function


#End Region

#Region "***** Private Sub *****"

    Public Sub AssignToMatter(ByVal matterId As Guid, matterFileNumber As String, selectedFolderId As String, Optional ByVal assignWithTime As Boolean = False)

        Dim matterSiteName As String = String.Empty
        Dim workSpace As String = String.Empty

        'get these values as backup to reset after operation
        Dim moveEnabled = My.OutlookSettings.MoveAssignedEmail
        ' Both settings are read before the Try so the Finally block can put them back. Because
        ' My.OutlookSettings is shared, other code that reads it during this call sees the
        ' temporary values.
        Dim closeEnabled = My.OutlookSettings.CloseAssignedEmail

        Try
            ' The flag is set before any check, so it stays True even when the method exits for an
            ' imported email or when no matter is current.
            Me.OutlookSavedToMatter = True

            ' If the item is not in the user's mailbox, moving and closing are both turned off for
            ' this call only. As a result, the close step below never closes the item.
            If Not CheckMailParentForUsersMailbox() Then
                My.OutlookSettings.MoveAssignedEmail = False
                My.OutlookSettings.CloseAssignedEmail = False
            End If

            If IsExternalMessage Then
                MsgBox("You cannot change the matter assignment from an imported email", MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                Exit Sub
            End If

            If My.Matters.MatterInformation.GetCurrent.Count <= 0 Then
                Exit Sub
            End If

            ' assignWithTime is stored on the instance and is not acted on directly here.
            Me.CreateTimeEntry = assignWithTime

            'change all new reply messages to be newly created
            If Me.FrontEndReplyOrForward Then
                Me.FrontEndReplyOrForward = False
            End If

            _logger.Info($"Email {Outlook.GetEmailName(Me)} is being assigned to matter {matterFileNumber}- {matterId} due to user {My.Staff.Staff.StaffGUID}")
            SetActualMatterBasedDetail(matterFileNumber, matterId, selectedFolderId, False, False)

            ' A draft marked here makes the next SaveNewTimeEntry push a SaveDraft before it sends
            ' the time entry XML.
            If Me.MailBoxType = LEAPMailboxType.Draft Then
                Me.NotSavedToFrontEnd = True
            End If

            'close and complete
            If My.OutlookSettings.MoveAssignedEmail Then
                ' With moving enabled, the method returns here without closing the item. The
                ' Finally block still restores the settings.
                Exit Sub
            End If

            If (Not IsNothing(Me.MailItem)) Then
                If (Me.MailItem.Sent = True) Then
                    If (My.OutlookSettings.CloseAssignedEmail = True) Then
                        ' Close(0) closes the inspector and saves changes. This happens only when
                        ' the item is Sent and closing is enabled.
                        Me.MailItem.Close(0)
                        Me.Finalize()
                    End If
                End If
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            'reset these values
            My.OutlookSettings.MoveAssignedEmail = moveEnabled
            My.OutlookSettings.CloseAssignedEmail = closeEnabled
        End Try
    End Sub

#End Region

#Region "***** SendAttachmentBillingInfo *****"

    Public Sub SendAttachmentBillingInfo()
        Try
            If MailItem IsNot Nothing Then
                ' Only the subject is passed. Errors are logged but not shown to the user.
                AutotimeAttachment.SendXMLIfBillableAttachment(MailItem.Subject)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

#End Region

#Region "***** OpenMatter *****"

    ''' <summary>
    ''' Open the matter inside leap
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenMatter()
        Try
            Dim sFileName As String = My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName
            ' The action, document GUID, matter GUID, file path, name and folder are packed into
            ' one data XML. The ?. passes Nothing when FilePath is not set, and the XML is then
            ' written to the automation output file.
            Dim oDataXML = CommonXML.LeapDataXML(ElriZaActions.OpenMatter, Me.DocumentGUID, Me.MatterGUID, Me.FilePath?.FullName, Me.Name, Me.FolderId)

            Tools.XML.XML.SaveXML(sFileName, oDataXML)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

#End Region

#Region "***** Send To Teams *****"

    Public Sub SendToTeams()

        Try

            If (Not MailItem.Saved) Then

                Dim sDisplayName As String
                ' The subject is checked only for empty while the name is checked for whitespace,
                ' so a subject of only spaces is still used as the display name.
                Dim bIsSubjectNull = String.IsNullOrEmpty(MailItem.Subject)
                Dim bIsNameNull = String.IsNullOrWhiteSpace(Name)
                If (Not bIsSubjectNull) Then
                    sDisplayName = MailItem.Subject
                ElseIf (Not bIsNameNull) Then
                    sDisplayName = Name
                Else
                    sDisplayName = "Untitled - Message"
                End If
                Dim vbResult As MsgBoxResult = MsgBox($"Save changes to '{sDisplayName}'?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                ' Only Yes saves and continues; No and Cancel both return without sending. The
                ' Finally block still hides the status form.
                If vbResult = MsgBoxResult.Yes Then
                    Me.TrySaveMailItem(m_oMailItem)
                Else
                    Exit Sub
                End If

            End If

            Dim oCommunicationService As ILeapCommunicationService =
                    ServiceLocator.Resolve(Of LeapCommunicationServiceFactory)().Resolve(CommunicationServiceType.Pipe)
            Dim oCommand As New JObject()
            ' The command is sent as
            ' {"action":"automation.sendDocument","request":{"documentId":...,"matterId":...}}
            ' with the document and matter GUIDs.
            oCommand("action") = "automation.sendDocument"
            oCommand("request") = New JObject() From
            {
                {"documentId", Me.DocumentGUID},
                {"matterId", Me.MatterGUID}
            }

            oCommunicationService.SendMessage(oCommand.ToString)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            Tools.StatusForm.StatusFormHide()
        End Try

    End Sub

#End Region

#Region "***** Communications *****"

    Friend Function GetWordDocumentObject() As Object
        If IsNothing(Me.MailItem) Then
            Throw New BrilaTroException("We don't have an email object")
        End If

        'get the window handle from the cache or from outlook
        Dim iCounter As Integer
        ' The loop tries up to 12 times and sleeps 250 ms between tries but not after the last, so
        ' waiting adds up to at most 11 × 250 = 2750 ms. Errors on tries 1 to 11 are logged at
        ' debug level, an error on try 12 is wrapped and thrown, and a Nothing result on every try
        ' reaches the final throw.
        For iCounter = 1 To 12
            Try
                Dim oDoc = Me.MailItem.GetInspector.WordEditor
                If Not oDoc Is Nothing Then
                    'we are ready to roll
                    Return oDoc
                End If
            Catch ex As Exception
                If iCounter = 12 Then
                    ' Finally a check when we really have an error
                    Throw New BrilaTroException(ex.Message, ex)
                Else
                    _logger.Debug($"GetWordDocumentObject: WordEditor not ready (attempt {iCounter}/{12}): {ex.Message}")
                End If
            End Try
            If iCounter < 12 Then
                Threading.Thread.Sleep(250)
            End If
        Next
        Throw New BrilaTroException("Unable to capture the Word Editor for this email")
    End Function

#End Region

#Region "***** Properties *****"

    Private Function ConvertStringToDatetimeOffset(sDate As String) As DateTimeOffset
        Try
            Dim oReturn As DateTimeOffset
            If DateTimeOffset.TryParse(sDate, oReturn) Then
                Return oReturn
            Else
                ' For a DateTimeOffset, Nothing is the default value, DateTimeOffset.MinValue. An
                ' unparsable string therefore returns MinValue rather than an error.
                Return Nothing
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            Return Nothing
        End Try
    End Function

    Private Sub FixIsMatterBasedProperty(ByVal bIsMatterBased As Boolean)

        If Not IsNothing(m_oLEAPProperty) Then
            'check if we are using the correct marking in the LEAP_MATTER_BASED_EMAIL
            If Me.GetProperty("LEAP Matter Based Email").ToBoolean <> bIsMatterBased Then
                Me.SetCustomProperty("LEAP Matter Based Email", CStr(bIsMatterBased))
                If bIsMatterBased Then
                    Me.SetLeapCategory()
                Else
                    Me.RemoveLeapCategory()
                End If
            End If
        End If

    End Sub

    Private Function CheckMailItemParentIsValid() As Boolean
        Dim bResult As Boolean = False
        Try
            ' Returns True only when the parent's Name is a String. If reading the parent throws,
            ' the error is shown and False is returned.
            If TypeOf Me.MailItem.Parent.Name Is String Then
                bResult = True
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        CheckMailItemParentIsValid = bResult
    End Function

    Private Sub ConvertLegacyIdentifiers()
        Try
            If IsNothing(Me.MailItem) Then
                Exit Sub
            End If

            'if the Mileage is empty then we have already been converted
            If String.IsNullOrEmpty(Me.MailItem.Mileage) Then
                Exit Sub
            End If

            Dim aItems() As String = Me.MailItem.Mileage.Split("|")
            ' Only 7 or 10 fields are parsed. Indexes 0, 2, 3, 4 and 5 are used and the rest are
            ' skipped. For example, "True|a|123|g|False|SENT|b" gives IsMatterBased True,
            ' MatterFileNumber "123" and MailBoxType Sent.
            If aItems.Length = 7 Or aItems.Length = 10 Then
                For iCounter As Integer = 0 To aItems.Length - 1
                    Dim sItem = aItems(iCounter)
                    Select Case iCounter
                        Case 0
                            Me.IsMatterBased = sItem.ToBoolean
                        Case 2
                            Me.MatterFileNumber = sItem
                        Case 3
                            Me.DocumentGUID = sItem.ToGUID
                        Case 4
                            Me.IsExternalMessage = sItem.ToBoolean
                        Case 5
                            ' The match ignores case because both sides are upper-cased. Any value
                            ' other than RECEIVED or SENT falls back to Received.
                            Select Case sItem.ToUpper
                                Case "RECEIVED".ToUpper
                                    Me.MailBoxType = LEAPMailboxType.Received
                                Case "SENT".ToUpper
                                    Me.MailBoxType = LEAPMailboxType.Sent
                                Case Else
                                    Me.MailBoxType = LEAPMailboxType.Received
                            End Select
                    End Select
                Next
            End If

            ' This runs even when no fields were parsed, using whatever flags the item already
            ' has. Items that are neither matter- nor card-based lose their LEAP properties.
            If Me.IsMatterBased Or Me.IsCardBased Then
                Me.OwnerUserInstanceGUID = Guid.NewGuid
                Me.OutlookProfile = m_sCurrentProfile
            Else
                Me.RemoveLEAPProperties()
            End If

            ' Imported messages keep their Mileage value, so this conversion runs again on them
            ' each time.
            If Not Me.IsExternalMessage Then
                'remove the Mileage value to show it has been converted
                Me.MailItem.Mileage = String.Empty
                Me.TrySaveMailItem(m_oMailItem)
            End If

        Catch ex As Exception
            ' Unlike most methods here, errors are wrapped and rethrown, so the caller must handle
            ' them.
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

    Private Function RecordAutotime(Optional setExplorerCache As Boolean = True) As Boolean
        Dim canStart As Boolean = True
        Try
            'Check with the parent explorer if this item has already been caught by the cache
            If Outlook.OutlookApplication.ActiveExplorer.Selection(1).EntryId = m_oMailItem.EntryId Then
                Dim leapMail = Outlook.SelectedPelvaVikFromExplorerMatterDetails.FirstOrDefault(Function(e) e.EntryId = m_oMailItem.EntryID)
                If leapMail IsNot Nothing Then
                    ' Returns False when the explorer cache already holds this item, so the caller
                    ' does not start recording again.
                    canStart = False
                    If setExplorerCache Then
                        'Cache the Active For time (if available) into an element to be used when needed 
                        Dim latestTotals = ActiveTimeFragments.Sum(Function(a) a.Duration.TotalMilliseconds)
                        leapMail.ActiveTimeFragments.AddRange(ActiveTimeFragments)
                        leapMail.ActiveTimeStopwatch.Elapsed.Add(ActiveTimeStopwatch.Elapsed)
                        leapMail.TimeElapsed.Add(New TimeSpan(0, 0, 0, 0, CInt(latestTotals)))
                        leapMail.ForceAutotimeRecording = True
                    End If
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return canStart

    End Function

    ''' <summary>
    ''' Only in single mode, when moving is disabled, is the cached explorer entry for this item
    ''' flagged for recording. In multi mode nothing is done here.
    ''' </summary>
    Private Sub ForceAutotimeRecording()
        'check single or multi mode
        If My.OutlookSettings.MoveAssignedEmail = False Then
            'Single mode
            'We need to restart autotime recording if move is disabled
            Dim selectedMail As PelvaVikInfo = Outlook.SelectedPelvaVikFromExplorerMatterDetails.FirstOrDefault(Function(e) e.EntryId = Me.MailItem.EntryId)
            If selectedMail IsNot Nothing Then
                selectedMail.ForceAutotimeRecording = True
            End If
        Else
            'Multi mode           
            'it is the responsability of the assignment settings from command to restart Autorecording.
        End If
    End Sub

    Private Function ConvertUserPropertiesToMAPIProperties() As LEAPFunctionResult
        ' The Failure value set here is what returns if an exception occurs, since only the normal
        ' path reaches the Success return.
        ConvertUserPropertiesToMAPIProperties = LEAPFunctionResult.Failure

        Dim bChanged As Boolean = False
        Try
            If Me.ConvertUserProperty("LEAP Document GUID") Then bChanged = True
            If Me.ConvertUserProperty("LEAP Matter Based Email") Then bChanged = True
            If Me.ConvertUserProperty("LEAP Matter Number") Then bChanged = True
            If Me.ConvertUserProperty("LEAP Matter GUID") Then bChanged = True
            If Me.ConvertUserProperty("LEAP Instance") Then bChanged = True

            ' The item is saved only when at least one of the five properties was converted and
            ' the item is Sent. Otherwise the conversion stays unsaved.
            If bChanged Then
                'only save if we are sure that some changes have taken place
                If Me.MailItem.Sent = True Then
                    Me.TrySaveMailItem(m_oMailItem)
                End If
            End If

            Return LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Function

#End Region

End Class
