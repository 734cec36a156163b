' Assigns an Outlook email to a matter, removes that assignment, and builds a new email from an
' XML instruction. SetActualMatterBasedDetail records the previous matter, applies the new matter
' details and decides by mailbox type whether to report the email, raise MatterDetailsChanged,
' create time entries and then close or move it. RemoveMatterDetails reverses this: it deregisters
' the email, strips the routing tag and LEAP properties, then hands off to a per-mailbox handler.
' CreateEmailFromXML chains creation steps that each return a LEAPFunctionResult and stops at the
' first Failure. All of these work on the shared MailItem, m_oLEAPProperty, MatterGUID and
' DocumentGUID state.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Management
Imports System.Xml
Imports DocumentFormat.OpenXml.ExtendedProperties
Imports ElriZa.Content.Contracts.Pdf
Imports ElriZa.LeapEventsService.EventsService.Constants
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Templates
Imports ValbeLio.Api.Model
Imports ElriZa.Utilities
Imports ElriZa.Content.Classes.Pdf
Imports ElriZa.Core.Utils
Imports MediatR
Imports Microsoft.Extensions.DependencyInjection
Imports System.Xml.Linq
Imports ElriZa.Utilities.Classes
Imports BrilaTro.OfficeApplications.Outlook

Partial Public Class PelvaVik : Implements IDisposable : Implements IMatterContactsOutlookItem

    ''' <summary>
    ''' Drafts, and Sent-folder items that have not really been sent, stop early once an address
    ''' book exists for the matter, so they are not reported yet. isInline suppresses closing and
    ''' moving, and fromExplorer allows the autotime handoff below.
    ''' </summary>
    Public Sub SetActualMatterBasedDetail(
        ByVal sMatterFileNumber As String,
        ByVal oMatterGUID As Guid,
        Optional ByVal folderId As String = "",
        Optional ByVal isInline As Boolean = False, Optional fromExplorer As Boolean = False)

        ' For a mailbox type that no Case matches, these stay Unknown and Nothing, and those
        ' values are what SendMessageToLEAP receives.
        Dim lSentType As EmailSendType = EmailSendType.Unknown
        Dim oMoveFolder As Object = Nothing
        Try
            DoNotAssignToMatter = False
            Dim oPreviousMatterGUID = New Guid
            ' The current MatterGUID is read before SetInternalMatterDetail runs, and it is stored
            ' only when no previous GUID is held, so repeated calls keep the first one. For
            ' example, an email on matter A assigned to B stores A, and A is then passed to
            ' SendMessageToLEAP as the previous matter.
            If PreviousMatterGUID = Nothing OrElse PreviousMatterGUID = Guid.Empty Then
                oPreviousMatterGUID = MatterGUID
                PreviousMatterGUID = oPreviousMatterGUID
            Else
                oPreviousMatterGUID = PreviousMatterGUID
            End If
            SetInternalMatterDetail(sMatterFileNumber, oMatterGUID)
            SetLeapCategory()
            Me.FolderId = folderId
            Select Case MailBoxType
                Case LEAPMailboxType.Sent
                    If MailItem.Sent = False Then
                        ' An address book is built only when Outlook has none for this file
                        ' number.
                        If Not Outlook.AddressBookExists(MatterFileNumber) Then LEAPContacts = New LEAPAddressBook(Me)
                        _logger.Debug($"Email ""{MailItem.Subject}"" is in Sent Items, but is not a Sent email.{System.Environment.NewLine}" & _
                                      "It will not be added to the matter yet.")
                        Exit Sub
                    End If
                    lSentType = EmailSendType.Sent
                    oMoveFolder = Outlook.LEAPSentItems
                Case LEAPMailboxType.Received
                    lSentType = EmailSendType.Received
                    oMoveFolder = Outlook.LEAPInbox
                Case LEAPMailboxType.Draft
                    lSentType = EmailSendType.Draft
                    If Not Outlook.AddressBookExists(MatterFileNumber) Then LEAPContacts = New LEAPAddressBook(Me)
                    _logger.Debug($"Email ""{MailItem.Subject}"" is in Drafts.{System.Environment.NewLine}" & _
                                  "It will not be added to the matter yet.")
                    Exit Sub
            End Select

            AddOrUpdateMailCacheDetails()

            ' For front-end replies or forwards nothing is sent, and RecordAutotime(True) is then
            ' not evaluated either, because it is only an argument.
            If Not FrontEndReplyOrForward Then SendMessageToLEAP(lSentType, oPreviousMatterGUID, oMoveFolder, 0, RecordAutotime(True))

            RaiseEvent MatterDetailsChanged(m_oMailItem)

            ' The time entry is saved after listeners have seen the changed details.
            If CreateTimeEntry Then SaveNewTimeEntry(False)

            ' With moving turned off, the email is only closed, and never when it is inline.
            If Not My.OutlookSettings.MoveAssignedEmail Then
                If My.OutlookSettings.CloseAssignedEmail AndAlso Not isInline Then MailItem.Close(0)
            Else
                'this is checks on whether the email is already in the target folder or not,
                'if it is in the target folder , it just saves the mail item and will not throw 
                'the not found error coming from move method of outlook if the email is already 
                'moved to the target folder
                If UCase(MailItem.Parent.Name) = UCase(oMoveFolder.Name) Then
                    If My.OutlookSettings.CloseAssignedEmail Then MailItem.Close(0)
                Else
                    ' When a document GUID is set, the email leaves EmailCollection before the
                    ' move.
                    If Not DocumentGUID = Guid.Empty Then Outlook.EmailCollection.Remove(DocumentGUID)
                    ' When explorer selection details refer to this same email by EntryId, they
                    ' receive the document GUID, billing flag and conversation and are forced to
                    ' record autotime. They are cleared afterwards so they cannot be reused for
                    ' another email.
                    If fromExplorer AndAlso My.AutomationSettings.TimeTrackingEnabled AndAlso
                       Not Outlook.SelectedNonPelvaVikMatterDetails Is Nothing AndAlso
                       Outlook.SelectedNonPelvaVikMatterDetails.EntryId = MailItem.EntryId Then
                        Outlook.SelectedNonPelvaVikMatterDetails.DocumentGUID = DocumentGUID
                        Outlook.SelectedNonPelvaVikMatterDetails.ForceAutotimeRecording = True
                        Outlook.SelectedNonPelvaVikMatterDetails.IsBillable = IsBillable
                        Outlook.SelectedNonPelvaVikMatterDetails.ConversationId = ConversationId
                        Dim actionType As AutoTimeActionType = Outlook.GetActionType(Outlook.SelectedNonPelvaVikMatterDetails.MailboxType)
                        ' An autotime entry is created here only when SaveNewTimeEntry did not run
                        ' above.
                        If CreateTimeEntry = False AndAlso My.OutlookSettings.MoveAssignedEmail Then Outlook.CreateAutoTimeEntry(Outlook.SelectedNonPelvaVikMatterDetails, True, actionType)
                        Outlook.SelectedNonPelvaVikMatterDetails = Nothing
                    End If
                    ' Inline emails stay in their folder.
                    If Not isInline Then MailItem.Move(oMoveFolder)
                    Finalize()
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and shown but not rethrown, so callers get no failure signal.
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            oMoveFolder = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' The GUIDs are copied first so that the per-mailbox handlers get the values held at entry,
    ''' whatever the removal calls below do.
    ''' </summary>
    Public Sub RemoveMatterDetails()
        Try
            Dim oDocumentGUID As Guid = DocumentGUID
            Dim oMatterGUID As Guid = MatterGUID
            Outlook.RemovePelvaVikMatterDetails(m_oMailItem)

            RemoveEmailRoutingTag()
            RemoveLeapProperties()

            ' This matches the exact folder display name. Deleted emails only raise the event;
            ' category removal and per-mailbox cleanup are skipped.
            If MailItem.Parent.Name.ToString = "Deleted Items" Then
                RaiseEvent MatterDetailsChanged(m_oMailItem)
                Exit Sub
            End If
            RemoveLEAPCategory()

            ' Every type other than Sent and Draft, including Received, goes through the received
            ' handler.
            Select Case MailBoxType
                Case LEAPMailboxType.Sent
                    RemoveMatterDetails_Sent(oMatterGUID, oDocumentGUID)
                Case LEAPMailboxType.Draft
                    RemoveMatterDetails_Draft(oMatterGUID, oDocumentGUID)
                Case Else
                    RemoveMatterDetails_Received(oMatterGUID, oDocumentGUID)
            End Select
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

    End Sub

    ''' <summary>
    ''' The tag is inserted only with AutoRouting on and for non-card-based emails. If inserting
    ''' into the body throws, the SafeMailItem path is tried instead.
    ''' </summary>
    Public Sub InsertEmailRoutingTag()
        If My.OutlookSettings.AutoRouting And Not IsCardBased Then
            Try
                InsertAutoRoutingTagToBody(MailItem)
            Catch ex As System.Exception
                _logger.Error(ex)
                InsertAutoRoutingTagUsingSafeMailItem()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' When a property object exists, each named LEAP property is deleted, and On Error Resume Next
    ''' lets the remaining deletions run even if one of them fails.
    ''' </summary>
    Public Function RemoveLEAPProperties()

        If Not m_oLEAPProperty Is Nothing Then
            'Only want to remove if properties exist, as it impacts macro performance
            On Error Resume Next
            m_oLEAPProperty.DeleteProperty("LEAP Document GUID")
            m_oLEAPProperty.DeleteProperty("LEAP Matter Number")
            m_oLEAPProperty.DeleteProperty("LEAP Firm GUID")
            m_oLEAPProperty.DeleteProperty("LEAP Matter Based Email")
            '[Scenario] Another user may have client folder view turned on, and so are seeing the email, but first user removes the assignment.
            '   Email is not removed from client folder view, as it is from a different user. The other user sees it and right clicks on the email in 
            '   client folder view.
            '[Outcome] The menu item allowing the move of the email to the matter email folder shows, as the LEAP Matter GUID has not been 
            '   successfully removed.
            '[Solution] Remove the LEAP Properties along with calling the other code required on each action.
            m_oLEAPProperty.DeleteProperty("LEAP Matter GUID")
            m_oLEAPProperty.DeleteProperty("LEAP Instance")
            m_oLEAPProperty.DeleteProperty("Conversation ID")
            m_oLEAPProperty.DeleteProperty("LEAP Origin Document GUID")
        End If

    End Function

    ''' <summary>
    ''' Compares the entry ID that GetParentFolderEntryID returns for the Outlook inbox with the one
    ''' it returns for this email's folder. If that lookup throws, bSuccess keeps its initial True.
    ''' </summary>
    Public Function CheckMailParentForUsersMailbox() As Boolean
        Dim lCurrentEmailParent As String = String.Empty
        Dim lCurrentMailBoxParent As String = String.Empty
        Dim bSuccess As Boolean = True
        Try
            lCurrentMailBoxParent = OutlookMiscellaneous.GetParentFolderEntryID(Outlook.OutlookInbox)
            lCurrentEmailParent = OutlookMiscellaneous.GetParentFolderEntryID(SafeMailItem.Parent)
            bSuccess = IIf(lCurrentMailBoxParent = lCurrentEmailParent, True, False)
        Catch ex As System.Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Groups are visible only for messages that are not external.
    ''' </summary>
    Public Function GetGroupVisibility() As Boolean
        Return Not IsExternalMessage

    End Function

    ''' <summary>
    ''' Returns False when there is no property object or the lookup throws.
    ''' </summary>
    Public Function PropertyExists(ByVal sPropertyName As String) As Boolean
        Dim bExists As Boolean = False
        Try
            If IsNothing(m_oLEAPProperty) Then Exit Try
            bExists = m_oLEAPProperty.PropertyExists(sPropertyName)
        Catch ex As System.Exception
            _logger.Error(ex)
        End Try
        Return bExists
    End Function

    ''' <summary>
    ''' The result stays Failure unless every step succeeds. The field integrity check can return
    ''' its own non-success result early, and an attachment failure jumps to CleanUp with Failure;
    ''' in both cases Finally still runs.
    ''' </summary>
    Public Function CreateEmailFromXML(ByVal oXML As XElement) As LEAPFunctionResult
        Dim oAttachment As FileInfo = Nothing
        Dim bIsDraft As Boolean = False
        Dim bShowSelectNamesDialog As Boolean = True
        Dim lResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oMiscFiles = Nothing
        Dim oMailItemRecipients = Nothing

        Try
            ' Document_Path is optional; when it is absent or empty, no attachment file is passed
            ' on.
            If Not String.IsNullOrEmpty(oXML.<Document_Path>.Value) Then
                oAttachment = oXML.<Document_Path>.Value.ToFileInfoObject
            End If
            bIsDraft = oXML.<Run_Field_Check>.Value.ToBoolean

            If Not CreateMailItem(oXML, oAttachment, oMailItemRecipients) = LEAPFunctionResult.Failure Then

                IsBillable = TimeTracking.GetAppointmentBillableDefault(oXML)

                OutlookProfile = m_sCurrentProfile

                If Not SetInternalPropertiesFromXML(oXML, oAttachment) = LEAPFunctionResult.Failure Then
                    If Not SetMailItemPropertiesFromXML(oXML, oMailItemRecipients) = LEAPFunctionResult.Failure Then

                        ' IsDraft also forces draft handling and uses Name as the subject,
                        ' whatever Run_Field_Check said.
                        If oXML.<IsDraft>.Value.ToBoolean = True Then
                            MailItem.Subject = oXML.<Name>.Value
                            bIsDraft = True
                        End If

                        'This is to ensure the correct message body is in place, regardless of whether fields are run correctly.
                        '   If the fields fail, the message body will have been set to the template prior to field running.
                        '   In order to change this, the body has to be set before merging.
                        OutlookMiscellaneous.SetMessageBody(MailItem, oXML)

                        ' The integrity check runs only for drafts that are not external front-end
                        ' messages.
                        If bIsDraft And Not FrontEndExternalMessage Then
                            Dim fieldIntegrityRes = OutlookFieldIntegrityCheck.FieldIntegrityCheck(Me)
                            If fieldIntegrityRes <> LEAPFunctionResult.Success Then
                                Return fieldIntegrityRes
                            End If
                        End If
                        ' Fields are merged after the body is set, so a failed merge leaves the
                        ' template body in place.
                        Merge()

                        ' For mailings, the merged fields are turned into plain text.
                        If IsMailing Then
                            Dim oEmail As PelvaVik = Me
                            OutlookMiscellaneous.ConvertFieldsToText(oEmail)
                        End If

                        If AddAttachmentsFromXML(oXML) <> LEAPFunctionResult.Success Then
                            GoTo CleanUp
                        End If

                        ' The names dialog stays enabled when the element is missing or empty.
                        If Not String.IsNullOrEmpty(oXML.<Show_SelectNamesDialog>.Value) Then bShowSelectNamesDialog = oXML.<Show_SelectNamesDialog>.Value.ToBoolean

                        ' The inspector is activated for every action except ComposeNewPelvaVik.
                        If Tools.Toolbox.ReturnEnum(GetType(ElriZaActions), oXML.<Action>.Value) <> ElriZaActions.ComposeNewPelvaVik Then MailItem.GetInspector.Activate()

                        ' The contact dialog appears only when it is allowed, the email is not
                        ' being sent automatically and the XML supplied no To address. ResolveAll
                        ' runs only if recipients were picked.
                        If bShowSelectNamesDialog And Not AutoSend And
                           String.IsNullOrEmpty(oXML.<EmailInformation>.<To>.Value) Then
                            ShowContactDialog(False, True)
                            If MailItem.Recipients.Count > 0 Then MailItem.Recipients.ResolveAll()
                        End If

                        ' Wait blocks until the subject has been set, so automatic sending sees
                        ' the final subject.
                        SetEmailSubjectAsync(oXML).Wait()
                        ' Field codes are hidden before saving. A temporary file is attached, the
                        ' item is saved and the file is deleted from disk. The attachment object
                        ' is held in oMiscFiles for release in Finally, and the email is then sent
                        ' through the RDO object for this mail item.
                        If AutoSend Then
                            If ShowFieldCodes Then ToggleFields()

                            TrySaveMailItem(m_oMailItem)

                            Dim oAttachments = MailItem.Attachments
                            Dim filePath = IO.Path.GetTempFileName()
                            oMiscFiles = oAttachments.Add(filePath)
                            TrySaveMailItem(m_oMailItem)
                            IO.File.Delete(filePath)

                            ' ReSharper disable once SuggestVarOrType_Elsewhere
                            Dim sentItem = Outlook.RDOSession.GetRDOObjectFromOutlookObject(MailItem)
                            sentItem.Send()
                        End If

                        ' The analytics event is sent only on the success path, tagged with
                        ' Source.
                        Extension.SendEventUsingSourceToGoogle("CreateEmailFromXML", Source)
                        lResult = LEAPFunctionResult.Success
                    End If
                End If
            End If

        Catch ex As System.Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            ' The attachment COM object is released even when an exception occurs.
            If Not oMiscFiles Is Nothing Then
                ElriZa.Services.Utils.ComObjects.Release(oMiscFiles)
                oMiscFiles = Nothing
            End If
        End Try
CleanUp:
        Return lResult

    End Function

    ''' <summary>
    ''' Loads the matter's card list synchronously through ICardService. With the Outlook address
    ''' book setting, the Outlook dialog is shown only when some matter contact has an email
    ''' address; otherwise the LEAP dialog is used.
    ''' </summary>
    Public Sub ShowContactDialog(Optional ByVal bShowError As Boolean = True, Optional ByVal calledOnNonUIthread As Boolean = False)
        Try
            Dim oResolve = ElriZa.Services.DI.ServiceLocator.Resolve(Of ICardService)
            Dim xml = ElriZa.Services.Utils.AsyncUtil.RunSync(Of XElement)(Function() oResolve.CreateCardListFromMatterCards(MatterGUID.ToString()))

            ' A NordeDor source with no card list raises the not-subscribed exception, which is
            ' caught below and shown as an expected error.
            If Source = LEAPSource.NordeDor AndAlso xml Is Nothing OrElse xml.HasElements = False Then
                Throw New BrilaTroNotSubscribedToMatterException(MatterGUID)
            End If

            If My.OutlookSettings.UseOutlookAddressBook Then
                If IsNothing(LEAPContacts) Then LEAPContacts = New LEAPAddressBook(Me)
                Dim addresses As New List(Of String)
                ' The loop stops at the first contact that adds any address, because only the
                ' existence of an address matters. For example, if the first two contacts have
                ' none and the third has one, the loop ends after the third.
                For Each contact As OutlookEmailContactDetails In LEAPContacts(Me) ' ReSharper disable once QualifiedExpressionMaybeNull
                    addresses.AddRange(contact.Addresses)
                    If addresses.Count Then Exit For
                Next
                If addresses.Count = 0 Then
                    ' When bShowError is False, the method returns silently.
                    If bShowError Then
                        MsgBox($"There are no cards on matter {MatterFileNumber.ToString} with email addresses.",
                                MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                    End If
                    Exit Sub
                End If
                ShowOutlookContactDialog(True)
            Else
                ' Only the LEAP dialog is told whether the call came from a non-UI thread.
                ShowLEAPContactDialog(calledOnNonUIthread)
            End If
        Catch enst As BrilaTroNotSubscribedToMatterException
            _logger.Error(enst)
            ErrorHandlerUtils.ShowExpectedError(enst, My.AutomationSettings.ApplicationName)
        Catch ex As System.Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

End Class
