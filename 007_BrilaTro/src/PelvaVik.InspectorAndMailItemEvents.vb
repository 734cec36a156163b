' Drives time recording and idle detection for one tracked Outlook email as its window opens,
' gains or loses focus, closes or is sent. MailItem_Open and Inspector_Activate start two timers,
' m_oTimeRecording and ActiveTimeStopwatch, and register the email with
' IdleDetectionServiceManager unless the computer is locked. Inspector_Deactivate, Inspector_Close
' and MailItem_Send stop them, and stopping the active-time stopwatch is followed by
' AddActiveTimeFragment. MailItem_Close handles unsent drafts and the save prompt, while
' MailItem_Send runs link processing plus precedent and firm checks before marking the email as
' sent. Closing and sending remove the email from Outlook.EmailCollection, keyed by the
' DocumentGUID that SetInternalMatterDetail assigns.
Imports System.Runtime.InteropServices
Imports BrilaTro.ObvoLio.Share
Imports BrilaTro.OfficeApplications.Outlook
Imports ElriZa.Content.Contracts
Imports ElriZa.Services
Imports ElriZa.Services.Communication
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Contracts.System
Imports ElriZa.Services.Utils
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.VisualBasic.CompilerServices

Partial Public Class PelvaVik
    Implements IDisposable
    Implements IMatterContactsOutlookItem

    ''' <summary>
    ''' Resumes both timers when this email's window gains focus, but only when m_oTimeRecording
    ''' exists and the computer is not locked. Each timer is checked on its own, so one that is
    ''' already running is left alone while the other is started.
    ''' </summary>
    Public Sub Inspector_Activate()
        _logger.Debug("********Inspector_Activate***********")
        _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Set ActivePelvaVik", DateTime.Now))
        ' Set before the Try block, so this email becomes the active one even if reading its name
        ' or starting the timers fails.
        TimeTracking.ActivePelvaVik = Me
        Try
            Dim sEmailName As String = Me.GetEmailNameOrSubject(False)
            If Not IsNothing(m_oTimeRecording) Then
                If Not TimeTracking.IsComputerLocked Then
                    If m_oTimeRecording.IsRunning() Then
                        _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording already running for ""{1}"": {2}", DateTime.Now, sEmailName, m_oTimeRecording.Elapsed))
                    Else
                        _logger.Debug(String.Format("Email Time Recording Starting for ""{0}"" {1}", sEmailName, m_oTimeRecording.Elapsed))
                        m_oTimeRecording.Start()
                        _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording STARTED for ""{1}"": {2}", DateTime.Now, sEmailName, m_oTimeRecording.Elapsed))
                    End If
                    ' The active-time stopwatch is handled independently of m_oTimeRecording, so
                    ' either can be resumed without the other.
                    If ActiveTimeStopwatch.IsRunning Then
                        _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording already running for ""{1}"": {2}", DateTime.Now, sEmailName, ActiveTimeStopwatch.Elapsed))
                    Else
                        _logger.Debug(String.Format("Email Time Recording Starting for ""{0}"" {1}", sEmailName, ActiveTimeStopwatch.Elapsed))
                        ActiveTimeStopwatch.Start()
                        _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording STARTED for ""{1}"": {2}", DateTime.Now, sEmailName, ActiveTimeStopwatch.Elapsed))
                    End If
                    'Register the email with idle detection as well
                    IdleDetectionServiceManager.Instance.SetActiveEmail(Me, sEmailName, DocumentGUID.ToString(), Me.IsMatterBased)
                End If
            End If
        Catch ex As Exception
            ' Failures here are logged and also shown to the user, unlike Inspector_Deactivate,
            ' which only logs them.
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Stops both timers for good when the window closes, then always unregisters and disposes this
    ''' object in the Finally block, even if stopping fails. After this call the object must not be
    ''' used again.
    ''' </summary>
    Public Sub Inspector_Close()
        _logger.Debug("********Inspector_Close***********")
        Try
            Dim sEmailName As String = Me.GetEmailNameOrSubject(False)
            'Ensure any existing time recording is stopped....
            If Not IsNothing(m_oTimeRecording) Then
                If m_oTimeRecording.IsRunning Then
                    m_oTimeRecording.Stop()
                    _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording STOPPED for ""{1}"": {2}", DateTime.Now, sEmailName, m_oTimeRecording.Elapsed))
                Else
                    _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording already stopped for ""{1}"": {2}", DateTime.Now, sEmailName, m_oTimeRecording.Elapsed))
                End If
            End If
            'Stop the Active Time Recording
            If Not IsNothing(ActiveTimeStopwatch) Then
                If ActiveTimeStopwatch.IsRunning Then
                    ActiveTimeStopwatch.Stop()
                    _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email ActiveTime ActiveRecording STOPPED for ""{1}"": {2}", DateTime.Now, sEmailName, ActiveTimeStopwatch.Elapsed))
                    ' Called only when the stopwatch goes from running to stopped. A stopwatch
                    ' already stopped by Inspector_Deactivate does not add a second fragment for
                    ' the same period.
                    AddActiveTimeFragment()
                Else
                    _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email ActiveTime ActiveRecording already stopped for ""{1}"": {2}", DateTime.Now, sEmailName, ActiveTimeStopwatch.Elapsed))
                End If
            End If

        Finally
            ' An email that never received a DocumentGUID was never added under a real key, so the
            ' collection removal is skipped for Guid.Empty.
            If Me.DocumentGUID <> Guid.Empty Then
                Outlook.EmailCollection.Remove(Me.DocumentGUID)
            End If
            Outlook.RemoveFromOpenedPelvaVikMatterDetails(Me.DocumentGUID)
            ' Dispose comes last because the two removals above still read DocumentGUID.
            Me.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Pauses recording when focus leaves this email. Idle detection is cleared only if it is
    ''' tracking this email, matched by the same DocumentGUID string that Inspector_Activate and
    ''' MailItem_Open register.
    ''' </summary>
    Public Sub Inspector_Deactivate()
        _logger.Debug("********Inspector_Deactivate***********")
        Try

            'This is necessary to ensure idle detection is suspended if we are doing idle detection checks on
            'this document.
            If IdleDetectionServiceManager.Instance.EntryIdOrDocumentId = Me.DocumentGUID.ToString Then
                IdleDetectionServiceManager.Instance.ClearActiveEmail()
            End If

            ' The idle-detection check above runs even for external messages. Only the timer
            ' handling below is skipped for them.
            If Me.IsExternalMessage Then
                'We don't deal with external messages in Leap.
                Return
            End If

            'Define the email name once to assist with debugging.
            Dim sEmailName As String = Me.GetEmailNameOrSubject(False)

            ' Neither this method nor Inspector_Activate resets the timers, so the Stop/Start pair
            ' pauses and resumes the same recording across focus changes.
            If m_oTimeRecording.IsRunning Then
                m_oTimeRecording.Stop()
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording STOPPED for ""{1}"": {2}", DateTime.Now, sEmailName, m_oTimeRecording.Elapsed))
            Else
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording already stopped for ""{1}"": {2}", DateTime.Now, sEmailName, m_oTimeRecording.Elapsed))
            End If

            If ActiveTimeStopwatch.IsRunning Then
                ActiveTimeStopwatch.Stop()
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email ActiveTime Recording STOPPED for ""{1}"": {2}", DateTime.Now, sEmailName, ActiveTimeStopwatch.Elapsed))
                AddActiveTimeFragment()
            Else
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email ActiveTime Recording already stopped for ""{1}"": {2}", DateTime.Now, sEmailName, ActiveTimeStopwatch.Elapsed))
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once when there is no mail item, a close is already in progress, the message is
    ''' front-end external, or the email is neither matter nor card based. Otherwise it stops
    ''' TimeEntry and records an active-time fragment before deciding how the close proceeds.
    ''' </summary>
    Public Sub MailItem_Close(ByRef Cancel As Boolean)
        _logger.Debug("********MailItem_Close***********")
        Try
            If IsNothing(MailItem) OrElse Me.CloseInProgress OrElse Me.FrontEndExternalMessage OrElse (Not IsMatterBased AndAlso Not IsCardBased) Then
                Return
            End If

            TimeEntry.Stop()
            _logger.Debug($"[AUTOTIME] Time Recording STOPPED: {TimeEntry.Elapsed}, Document: {Name}")

            AddActiveTimeFragment()

            ' An unsent non-precedent goes to CancelDraft, which receives Cancel by reference and
            ' so decides whether the close goes ahead. Processing ends there.
            If Not Me.IsPrecedent AndAlso Not MailItem.Sent Then
                CancelDraft(True, True, True, Cancel, True)
                Return
            End If
            ' Reached only for precedents or for emails already sent.
            OutlookLeapMarkup.SendLEAPCloseEmailXML(Me, addActivityNodes:=True)

            If MailItem.Saved = True Then
                'could happen email is already sent but the Close button is still up
                Return
            End If
            ' Past this check, only unsaved, unsent precedents remain to be prompted.
            If MailItem.Sent = True Then
                Return
            End If

            If Not IsPrecedent = True And Not String.IsNullOrEmpty(MailItem.Subject) Then
                Me.Name = MailItem.Subject
            ElseIf Not IsPrecedent = True And String.IsNullOrEmpty(MailItem.Subject) Then
                Me.Name = "Untitled Message"
            End If
            ' Yes saves through SaveAndClosePrecedent. No cancels the precedent and discards the
            ' mail item. Cancel keeps the window open and returns without housekeeping.
            Dim reply = MsgBox($"Save changes to '{Me.Name}' ?",
                                    MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNoCancel Or MsgBoxStyle.MsgBoxSetForeground,
                                    My.AutomationSettings.ApplicationName)
            Select Case reply
                Case MsgBoxResult.No
                    CancelPrecedent(bCloseEmail:=True)
                Case MsgBoxResult.Yes
                    ' A zero result lets the close proceed. Any other value sets Cancel so the
                    ' window stays open.
                    If SaveAndClosePrecedent() = 0 Then
                    Else
                        Cancel = True
                    End If
                Case MsgBoxResult.Cancel
                    Cancel = True
                    Return
            End Select
            ' Reached after No, or after Yes whatever the save result.
            If MailItem.Sent = False Then
                OutlookHouseKeeping.CheckIfWeRemoveOutlookFolder(MatterFileNumber, MailItem)
            End If

        Catch ex As System.Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Prepares a newly opened email. It has no Try block, so exceptions propagate to the caller.
    ''' </summary>
    Public Sub MailItem_Open(ByRef Cancel As Boolean)
        _logger.Debug("********MailItem_Open***********")

        ' And evaluates both operands, so MailItem.Sent is read even for non-matter emails, and
        ' MailItem must already be set. The address book is created only when none exists yet for
        ' this MatterFileNumber.
        If Me.IsMatterBased And MailItem.Sent = False Then
            Me.ForceAutotimeRecording()

            If Not Outlook.AddressBookExists(MatterFileNumber) Then
                ' Adding a LEAP Contacts Folder Requires a one time procedure per matter
                ' To avoid recreating the foldler each time, we create it only once. Subsequent
                ' calls will ignore this call since the folder already exists
                LEAPContacts = New LEAPAddressBook(DirectCast(Me, IMatterContactsOutlookItem))
            End If
        End If

        ' This will remove any hash entry referring to a 2.0.38.11 type Active Time fragement
        '  from a 2.0.38.11 session
        If m_oLEAPProperty.PropertyExists("Active Time Fragments List") Then
            m_oLEAPProperty.DeleteProperty("Active Time Fragments List")

            ' The fragment list is replaced with an empty one only when the old property was found
            ' and deleted.
            ActiveTimeFragments = New List(Of ActiveTimeFragment)()

        End If

        ' Overwritten each time Open fires.
        Me.DateOpened = DateTimeOffset.Now

        Dim sEmailName As String = Me.GetEmailNameOrSubject(False)
        If String.IsNullOrEmpty(Me.ConversationId) Then
            ' Example: a reply whose ParentInternetMessageId equals an opened email's
            ' InternetMessageId inherits that email's ConversationId. If nothing matches,
            ' FirstOrDefault gives Nothing and ConversationId stays empty.
            Dim oPelvaVikInfo As PelvaVikInfo = Outlook.OpenedPelvaVikMatterDetails.
                    Where(Function(e) e.InternetMessageId = Me.ParentInternetMessageId).FirstOrDefault
            'This is necessary since any email which is a reply or forward of a leap email would have its parent id the original email's
            'Messageid.
            If oPelvaVikInfo IsNot Nothing Then
                Me.ConversationId = oPelvaVikInfo.ConversationId
            End If
        End If

        ' While locked, no timer is started and idle detection is cleared.
        ' ManualActivateOnComputerUnlock is left set for the unlock handling to act on.
        If TimeTracking.IsComputerLocked Then
            _logger.Debug(String.Format("{0:hh:mm:ss:ff}[AUTOTIME] Computer is LOCKED, do not start time recording and stop idle detection. Email:""{1}"" {2}", DateTime.Now,
                                                                                                                                                          sEmailName, m_oTimeRecording.Elapsed))
            IdleDetectionServiceManager.Instance.ClearActiveEmail()
            TimeTracking.ManualActivateOnComputerUnlock = True
        Else
            'Set it here so it is set in the mailitem together with the inspector
            'This is necessary to ensure idle detection is started if we are doing idle detection checks on
            'this document. This will handle the case where lock screen did not fire for whatever reason
            IdleDetectionServiceManager.Instance.SetActiveEmail(Me, sEmailName, Me.DocumentGUID.ToString(), Me.IsMatterBased)
            'This needs to be done in MailItem open since opening the inspector takes
            ' a few moments.
            If m_oTimeRecording.IsRunning Then
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording already running for ""{1}"": {2}", DateTime.Now, sEmailName, m_oTimeRecording.Elapsed))
            Else
                m_oTimeRecording.Start()
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording STARTED for ""{1}"": {2}", DateTime.Now, sEmailName, m_oTimeRecording.Elapsed))
            End If
            If ActiveTimeStopwatch.IsRunning Then
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email ActiveTime Recording already running for ""{1}"": {2}", DateTime.Now, sEmailName, ActiveTimeStopwatch.Elapsed))
            Else
                ActiveTimeStopwatch.Start()
                _logger.Debug(String.Format("{0:hh:mm:ss:ff} [AUTOTIME] Email Time Recording STARTED for ""{1}"": {2}", DateTime.Now, sEmailName, ActiveTimeStopwatch.Elapsed))
            End If
        End If

        ' The null-conditional calls let this log line run when there is no active explorer or
        ' inspector; the caption is then blank.
        _logger.Debug($"Active Explorer:{Outlook.OutlookApplication.ActiveExplorer?.Caption}, Active Inspector:{Outlook.OutlookApplication.ActiveInspector?.Caption}")
    End Sub

    ''' <summary>
    ''' Validates and finalises the email just before Outlook sends it. The Finally block removes it
    ''' from EmailCollection on every path where Cancel stays False, including the early Exit Sub
    ''' calls.
    ''' </summary>
    Public Sub MailItem_Send(ByRef Cancel As Boolean)
        Try
            ' A placeholder name is replaced by the subject before anything below reads Me.Name.
            If Me.Name = "New Email" Then
                Me.Name = MailItem.Subject
            End If
            ' ObvoLio links are processed for every email, including ones that are neither
            ' matter nor card based.
            ObvoLio.Share.ObvoLio.ProcessObvolioLinks(Me)
            ' Not binds tighter than And, which binds tighter than Or, so this reads (not matter
            ' and not card) or front-end external.
            If Not Me.IsMatterBased And Not Me.IsCardBased Or Me.FrontEndExternalMessage Then
                Exit Sub
            End If
            ' Runs before the precedent and firm checks, so it happens even when one of them then
            ' cancels the send.
            OutlookHouseKeeping.CheckIfWeRemoveOutlookFolder(MatterFileNumber, MailItem)

            ' Card-based emails skip both the precedent and the firm checks.
            If Not IsCardBased Then
                If Me.IsPrecedent Then
                    Cancel = True
                    MsgBox(My.Resources.MessageOutlookCantSendPrecedent, MsgBoxStyle.Exclamation, My.AutomationSettings.ApplicationName)
                    Exit Sub
                End If
                'Check if current firm GUID matches. If not cancel the send.
                If Me.FirmGUID <> My.AutomationSettings.FirmGUID Then
                    Cancel = True
                    MsgBox(String.Format(My.Resources.MessageCancelSendWrongFirm, My.AutomationSettings.ApplicationName), MsgBoxStyle.Exclamation, My.AutomationSettings.ApplicationName)
                    Exit Sub
                End If
            End If
            ' Set only after the checks pass, so a cancelled send keeps its previous mailbox type.
            Me.MailBoxType = LEAPMailboxType.Sent

            'If this account is using LEAP generated rty tags
            'create just before send since information is available.
            InsertEmailRoutingTag()

            'We only stop time recording
            'on SEND
            ActiveTimeStopwatch.Stop()
            _logger.Debug($"{Date.Now:hh:mm:ss:ff} [AUTOTIME] Email ActiveTime Recording STOPPED for ""{Me.Name}"": {ActiveTimeStopwatch.Elapsed}")

            AddActiveTimeFragment()

            ' CInt rounds to the nearest whole second, with halves going to the even number. For
            ' example, 90.5 gives 90 and 91.5 gives 92. TimeEntry is not stopped here, so this is
            ' its elapsed time at the moment of sending.
            Me.ElapsedSeconds = CInt(TimeEntry.Elapsed.TotalSeconds)

            'Replicate LEAP-only button for Outlook.
            If My.OutlookSettings.MoveAssignedEmail Then
                ' Applied only when MoveAssignedEmail is on: the sent copy is filed in the LEAP
                ' sent folder and the current profile is stamped on the email.
                MailItem.SaveSentMessageFolder = Outlook.LEAPSentItems
                Me.FrontEndReplyOrForward = False
                Me.OutlookProfile = m_sCurrentProfile
            End If

        Catch ae As AggregateException
            ' Only a ObvoLioException wrapped as the inner exception cancels the send; any
            ' other failure shows an error but leaves Cancel unchanged, so the email still goes
            ' out.
            If ae.InnerException?.GetType() Is GetType(ObvoLioException) Then
                Cancel = True
                _logger.Error(ae.InnerException, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ae.InnerException, "LEAP", "")
            Else
                _logger.Error(ae, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ae, My.AutomationSettings.ApplicationName, "")
            End If
        Catch ex As ObvoLioException
            Cancel = True
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' Precedent and firm-mismatch cancellations keep the email in the collection, because
            ' it stays open for editing.
            If Not Cancel Then
                Outlook.EmailCollection.Remove(Me.DocumentGUID)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Tells LEAP the document is cancelled, then optionally closes the mail item with save mode 1,
    ''' which is Outlook's discard option. Errors are shown to the user, not rethrown.
    ''' </summary>
    Public Sub CancelPrecedent(bCloseEmail As Boolean)
        Try
            OutlookLeapMarkup.SendLEAPCancelDocumentXML(Me)
            If bCloseEmail Then
                MailItem.Close(1)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Stamps firm, owner, profile and matter identity onto the email. A DocumentGUID is generated
    ''' only when none exists, so repeated calls keep the same key for EmailCollection.
    ''' </summary>
    Public Sub SetInternalMatterDetail(sMatterFileNumber As String, oMatterGUID As Guid)
        Try
            Me.FirmGUID = My.AutomationSettings.FirmGUID
            Me.OwnerUserInstanceGUID = My.UserInformation.InstanceGUID
            Me.OutlookProfile = m_sCurrentProfile
            Me.MatterFileNumber = sMatterFileNumber
            Me.MatterGUID = oMatterGUID
            ' Example: passing Guid.Empty makes IsMatterBased False and, below, sets
            ' FailedToGetLeapProperty to True. This method never sets that flag back to False.
            Me.IsMatterBased = Not oMatterGUID.Equals(Guid.Empty)
            If Me.DocumentGUID = Guid.Empty Then
                Me.DocumentGUID = Guid.NewGuid()
            End If
            If Me.MatterGUID = Guid.Empty Then
                _logger.Debug("Unable to Get Leap Properties")
                Me.FailedToGetLeapProperty = True
            End If
        Catch ex As Exception
            ' Any failure is rethrown as BrilaTroException with the same message and
            ' the original as its inner exception.
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

End Class
