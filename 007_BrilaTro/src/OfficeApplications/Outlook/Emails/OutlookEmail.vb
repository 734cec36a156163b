' Module-level entry points that route Outlook ribbon actions, inspector events and XML requests
' to PelvaVik objects. Those objects are held in a collection and found with
' GetItemFromCollection, by mail item or by document GUID. Create, open, update and assign
' requests arrive as XML, are parsed here and handed to PelvaVik methods. Inspector and button
' events all pass through EmailEvent, which refuses editing actions in view mode and then
' dispatches on the EmailEvents code. Shared state includes the action in progress, the single
' 30-second request timer, OpenedEmailGUID and the Teams flag, and EnableDisableToolbar is raised
' after changes so the UI can re-query the read-only helpers.
Imports System.IO
Imports BrilaTro.Tools

Namespace OfficeApplications.Outlook.Emails
    Public Module OutlookEmail

#Region "Events"

        ''' <summary>
        ''' Raised with Nothing when a request is sent or times out, and with a specific mail item
        ''' after matter details change or a precedent update, so handlers must accept a null item.
        ''' </summary>
        Public Event EnableDisableToolbar(ByVal oMailItem As Object)

#End Region

#Region "Variables"

        ''' <summary>
        ''' Backing store for OutlookActionInProgress. It is reset to EmailEvents.None when a
        ''' request times out or when UpdatePrecedent finishes, whichever happens first.
        ''' </summary>
        Private m_oActionInProgress As EmailEvents
        Private m_sStatusBarText As String

        ''' <summary>
        ''' Holds the pending-request timer. RaiseEventRequestSent replaces it, and ResetTimeout or
        ''' the expiry handler dispose it and set it back to Nothing, so at most one timer is live
        ''' at a time.
        ''' </summary>
        Friend Property RequestTimeout As TimeOut

        ''' <summary>
        ''' The optional argument is part of the property signature, so callers can write
        ''' OutlookActionInProgress(False) = value. Both accessors read or write only the backing
        ''' field, and each assignment is written to the debug log.
        ''' </summary>
        Public Property OutlookActionInProgress(Optional ByVal bUpdateStatusText As Boolean = True) As EmailEvents
            Get
                Return m_oActionInProgress
            End Get
            Set(Value As EmailEvents)
                m_oActionInProgress = Value
                _logger.Debug("ActionInProgress: " & m_oActionInProgress.ToString)
            End Set
        End Property

        ''' <summary>
        ''' Backing field for IsTeamsEnabled. OpenEmail overwrites it from the MicrosoftTeamsEnabled
        ''' node, but only when OpenEmail gets past its missing-file exit.
        ''' </summary>
        Private Property m_bIsTeamsEnabled As Boolean = False


        Public Property IsTeamsEnabled As Boolean
            Get
                Return m_bIsTeamsEnabled
            End Get
            Set(value As Boolean)
                m_bIsTeamsEnabled = value
            End Set
        End Property

        ''' <summary>
        ''' Re-entry guard for Timeout_TimedOutHandler. It is set while the timeout message is
        ''' shown, so a second expiry arriving during that message skips the whole handler instead
        ''' of showing another message.
        ''' </summary>
        Private _timeoutDialogOpen As Object = False

        ''' <summary>
        ''' Logger shared by the module's methods. Most catch blocks write the exception here before
        ''' ShowUnexpectedError is called.
        ''' </summary>
        Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("OutlookEmail")

#End Region

#Region "Email Events"
        ''' <summary>
        ''' Deletes the Precedent from the Documents Folder
        ''' </summary>
        ''' <param name="oCurrentItem"></param>
        ''' <remarks></remarks>
        Public Sub CancelPrecedent(oCurrentItem As Object)
            ' Each public wrapper in this region forwards to EmailEvent with a literal False for
            ' the ByRef cancel flag, so any cancellation EmailEvent sets is discarded. The
            ' wrappers differ only in the EmailEvents code they pass.
            EmailEvent(oCurrentItem, EmailEvents.CancelPrecedent, False)
        End Sub

        ''' <summary>
        ''' Shows Email Properties
        ''' </summary>
        ''' <param name="oCurrentItem"></param>
        ''' <remarks></remarks>
        Public Sub ShowEmailProperties(oCurrentItem As Object)
            EmailEvent(oCurrentItem, EmailEvents.ShowEmailProperties, False)
        End Sub

        ''' <summary>
        ''' Save the Precedent as an email template and closes the precedent
        ''' </summary>
        ''' <param name="oCurrentItem">Current Msword Document Precedent</param>
        Public Sub SaveAndClosePrecedent(oCurrentItem As Object)
            EmailEvent(oCurrentItem, EmailEvents.SaveAndClosePrecedent, False)
        End Sub

        ''' <summary>
        ''' Leads EmailEvent to call SaveDraft(True, True), whereas SaveDraftEmail leads to
        ''' SaveDraft(False, True). This event is among those refused while the email is in view
        ''' mode.
        ''' </summary>
        Public Sub SaveAndCloseDraft(oCurrentItem As Object)
            EmailEvent(oCurrentItem, EmailEvents.SaveAndCloseDraft, False)
        End Sub

        ''' <summary>
        ''' Saves the Draft Email
        ''' </summary>
        ''' <param name="oCurrentItem">Current Outlook Mailitem Draft</param>
        ''' <remarks></remarks>
        Public Sub SaveDraftEmail(oCurrentItem As Object)
            ' SaveDraft is not in EmailEvent's view-mode block list, so it still runs when
            ' InViewMode is True.
            EmailEvent(oCurrentItem, EmailEvents.SaveDraft, False)
        End Sub
        ''' <summary>
        ''' The UpdateEmail event makes EmailEvent call RequestUpdate and then set ShowFieldCodes to
        ''' True. It is refused in view mode.
        ''' </summary>
        Public Sub RequestUpdate(oCurrentItem As Object)
            EmailEvent(oCurrentItem, EmailEvents.UpdateEmail, False)
        End Sub
        ''' <summary>
        ''' The CancelDraft event calls CancelDraft(True, True, False, False, False) on the tracked
        ''' item.
        ''' </summary>
        Public Sub CancelDraft(oCurrentItem As Object)
            EmailEvent(oCurrentItem, EmailEvents.CancelDraft, False)
        End Sub
        ''' <summary>
        ''' Leads to SaveNewTimeEntry(False). SendWithTimeEntry below passes True instead. Both are
        ''' blocked in view mode.
        ''' </summary>
        Public Sub AddNewTimeEntry(oCurrentItem As Object)
            EmailEvent(oCurrentItem, EmailEvents.SaveNewTimeEntry, False)
        End Sub
        Public Sub SendWithTimeEntry(oCurrentItem As Object)
            EmailEvent(oCurrentItem, EmailEvents.SendWithTimeEntry, False)
        End Sub

        ''' <summary>
        ''' Flips IsBillable on the tracked item. SetBillable then copies the new value into the
        ''' matching explorer cache entry, keyed by the mail item's EntryId.
        ''' </summary>
        Public Sub ToggleBillable(oCurrentItem As Object)
            EmailEvent(oCurrentItem, EmailEvents.ToggleBillable, False)
        End Sub
        ''' <summary>
        ''' Delegates to the tracked item's SendToTeams. Untracked items are ignored, because
        ''' EmailEvent exits when the lookup fails for any event other than the two assignment
        ''' launches.
        ''' </summary>
        Public Sub SendToTeams(oCurrentItem As Object)
            EmailEvent(oCurrentItem, EmailEvents.SendToTeams, False)
        End Sub
#End Region

#Region "Email Information"

        ''' <summary>
        ''' Call after handing a request on. Any earlier timer is disposed first, so only one
        ''' 30-second timer runs, and Timeout_TimedOutHandler fires if nothing resets it in that
        ''' window. UpdatePrecedent calls ResetTimeout to stop it. The toolbar event is raised with
        ''' Nothing so the UI re-evaluates button state while the request is pending.
        ''' </summary>
        Friend Sub RaiseEventRequestSent(ByVal sStatusTextMessage As String)
            _logger.Debug(sStatusTextMessage)

            'Start the Timeout event to check if the Adaptor has returned the request
            ResetTimeout()
            ' TimeSpan(0, 0, 30) takes hours, minutes and seconds, so this is a 30-second window.
            RequestTimeout = New TimeOut(New TimeSpan(0, 0, 30))
            AddHandler RequestTimeout.TimedOut, AddressOf Timeout_TimedOutHandler

            'Enable and disable the toolbar buttons
            RaiseEventEnableDisableToolbar(Nothing)
        End Sub

        ''' <summary>
        ''' Runs when the request timer expires. The flag is set before the message is shown, so a
        ''' repeat expiry during the message is ignored. Afterwards, the action is reset to None and
        ''' the toolbar refreshed so buttons reflect that no request is pending. The timer is then
        ''' disposed and cleared.
        ''' </summary>
        Friend Sub Timeout_TimedOutHandler()
            If Not _timeoutDialogOpen Then
                _logger.Debug("We have timed out waiting for the front end")
                _timeoutDialogOpen = True
                Global_mMiscellaneous.CallMessages(42)
                _timeoutDialogOpen = False

                ' The False argument goes to the property's optional parameter. The setter still
                ' logs the change.
                OutlookActionInProgress(False) = EmailEvents.None
                RaiseEventEnableDisableToolbar(Nothing)

                If Not IsNothing(RequestTimeout) Then
                    RequestTimeout.Dispose()
                    RequestTimeout = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stops and drops the pending timer. The handler is detached before Dispose, so this
        ''' module's handler receives no later expiry from it. With no timer the method returns at
        ''' once. Failures are rethrown wrapped in BrilaTroException, so they reach the caller;
        ''' UpdatePrecedent catches them in its own handler.
        ''' </summary>
        Private Sub ResetTimeout()
            Try

                If IsNothing(RequestTimeout) Then
                    Exit Sub
                End If

                RemoveHandler RequestTimeout.TimedOut, AddressOf Timeout_TimedOutHandler
                RequestTimeout.Dispose()
                RequestTimeout = Nothing

            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub
        ''' <summary>
        ''' Public hook so other code can raise EnableDisableToolbar, because a VB event can only be
        ''' raised from inside the module that declares it.
        ''' </summary>
        Public Sub RaiseEventEnableDisableToolbar(oMailItem As Object)
            RaiseEvent EnableDisableToolbar(oMailItem)
        End Sub
        ''' <summary>
        ''' Builds an email from XML through a new PelvaVik. The result stays Failure when oXML is
        ''' Nothing or an exception occurs, and the status form is hidden on every path. In Finally,
        ''' an auto-sent item is discarded and its COM reference released. Before the discard, a
        ''' tracked item with the same DocumentGUID is marked CloseInProgress. EditPrecedent reuses
        ''' this method unchanged.
        ''' </summary>
        Public Function CreateNewEmail(oXML As XElement) As LEAPFunctionResult
            Dim oPelvaVik As PelvaVik = Nothing
            CreateNewEmail = LEAPFunctionResult.Failure

            Try
                oPelvaVik = New PelvaVik

                If Not IsNothing(oXML) Then
                    CreateNewEmail = oPelvaVik.CreateEmailFromXML(oXML)
                End If

                StatusForm.StatusFormHide()

            Catch ex As Exception
                StatusForm.StatusFormHide()
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                StatusForm.StatusFormHide()

                If oPelvaVik IsNot Nothing Then
                    If oPelvaVik.MailItem IsNot Nothing Then
                        If oPelvaVik.AutoSend Then
                            Dim nonPelvaVik As PelvaVik = Nothing
                            'We are at risk of closing a non leap email with a close draft flag set to true
                            'Need to ensure the document is a leap email before closing.
                            If Not oPelvaVik.DocumentGUID = Guid.Empty Then
                                Dim result = GetItemFromCollection(oPelvaVik.DocumentGUID, nonPelvaVik)
                                If result = LEAPFunctionResult.Success Then
                                    nonPelvaVik.CloseInProgress = True
                                End If
                            End If

                            'Ensure email is always discarded when automtaically sent on the backend.
                            oPelvaVik.MailItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                        End If

                        ' The reference is released whether or not the item was auto-sent. The
                        ' property is then cleared so later code on this PelvaVik does not reach
                        ' the released object.
                        ElriZa.Services.Utils.ComObjects.Release(oPelvaVik.MailItem)
                        oPelvaVik.MailItem = Nothing
                    End If
                End If
                oPelvaVik = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Looks for the email in local folders by its document GUID. When nothing matches, the
        ''' user is told to find it manually and nothing else happens. When found, the item is
        ''' displayed and its inspector brought to the front.
        ''' </summary>
        Public Sub OpenEmailFromMailBox(oXML As XElement)
            Dim oOpenMailItem As Object = Nothing

            Try
                oOpenMailItem = GetMailItemFromFolders(oXML)

                If IsNothing(oOpenMailItem) Then
                    MsgBox("Could not find MailItem on this machine. Please locate the item in Outlook to change the Matter.", MsgBoxStyle.Information, AutomationSettings.ApplicationName)

                Else
                    oOpenMailItem.Display()
                    oOpenMailItem.GetInspector.Activate()
                End If


            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try
        End Sub

        ''' <summary>
        ''' Gets a Mailitem from Outlook folders
        ''' </summary>
        ''' <param name="oXML">Current Xml Information</param>
        ''' <returns>MailItem</returns>
        ''' <remarks></remarks>
        Private Function GetMailItemFromFolders(oXML As XElement) As Object
            ' Searches four folders in a fixed order: LEAPInbox, LEAPSentItems, OutlookInbox, then
            ' OutlookSentItems. It returns the first item whose "LEAP Document GUID" property
            ' converts to the requested GUID. Items are read one at a time, so the cost grows with
            ' folder size. Returns Nothing when no folder matches or after an exception has been
            ' shown.
            GetMailItemFromFolders = Nothing
            ' Value on the Elements sequence reads the first matching element. This line sits
            ' outside the Try, so a conversion failure propagates to OpenEmailFromMailBox, which
            ' reports it.
            Dim gDocumentGuid As Guid = oXML.Elements("Code_Document").Value.ToGUID
            Dim gMatterGuid As Guid = Guid.Empty
            Try

                For Each oOutlookMailItem In Outlook.LEAPInbox.Items
                    If LEAPMAPIPropertyUtils.TryGetPropertyValue(oOutlookMailItem, "LEAP Document GUID").ToGUID = gDocumentGuid Then
                        GetMailItemFromFolders = oOutlookMailItem
                        Exit Function
                    End If
                Next

                For Each oOutlookMailItem In Outlook.LEAPSentItems.Items
                    If LEAPMAPIPropertyUtils.TryGetPropertyValue(oOutlookMailItem, "LEAP Document GUID").ToGUID = gDocumentGuid Then
                        GetMailItemFromFolders = oOutlookMailItem
                        Exit Function
                    End If
                Next

                For Each oOutlookMailItem In Outlook.OutlookInbox.Items
                    If LEAPMAPIPropertyUtils.TryGetPropertyValue(oOutlookMailItem, "LEAP Document GUID").ToGUID = gDocumentGuid Then
                        GetMailItemFromFolders = oOutlookMailItem
                        Exit Function
                    End If
                Next

                For Each oOutlookMailItem In Outlook.OutlookSentItems.Items
                    If LEAPMAPIPropertyUtils.TryGetPropertyValue(oOutlookMailItem, "LEAP Document GUID").ToGUID = gDocumentGuid Then
                        GetMailItemFromFolders = oOutlookMailItem
                        Exit Function
                    End If
                Next

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try
        End Function
        ''' <summary>
        ''' Precedents are opened for editing the same way a new email is built, so CreateNewEmail's
        ''' auto-send discard and status form handling apply here too.
        ''' </summary>
        Public Function EditPrecedent(oXML As XElement) As LEAPFunctionResult
            Return CreateNewEmail(oXML)
        End Function

        ''' <summary>
        ''' Opens an email from a request. When Open_From_MailBox is true, the folder search is used
        ''' and success stays True. Otherwise, a missing Document_Path file ends the method before
        ''' any caching, callback or Teams update. The email is first located by its document GUID
        ''' through the saved document XML. If that fails, the file is opened with its associated
        ''' application.
        ''' </summary>
        Public Sub OpenEmail(oXML As XElement)
            ' The FileInfo is built before the Try, so an empty or invalid path throws to the
            ' caller rather than into the error dialog below.
            Dim oInfo As New FileInfo(oXML.Elements("Document_Path").Value)
            Dim success As Boolean = True
            Dim internetMessageId As String = ""
            Dim conversationId As String = ""
            Try
                If oXML.Elements("Open_From_MailBox").Value.ToBoolean Then
                    OpenEmailFromMailBox(oXML)
                Else
                    If Not oInfo.Exists Then
                        Exit Sub
                    End If
                    ' OpenedEmailGUID is shared with IsExternalMessage. While it is not
                    ' Guid.Empty, the EntryID/Sent test there cannot report a message as external.
                    OpenedEmailGUID = oXML.Elements("Code_Document").Value.ToGUID
                    success = OpenByEmailGuid(OpenedEmailGUID.ToString(), internetMessageId, conversationId)
                    If Not success Then
                        ' Process.Start with a file path opens the file with the application
                        ' registered for its extension. This is the fallback when no Outlook item
                        ' is found for the GUID.
                        System.Diagnostics.Process.Start(oInfo.FullName)
                    End If
                End If
                ' success is passed as the openedFromMailbox argument. A file-system open that
                ' fell back to Process.Start is therefore cached with IsOpenedFromMailbox False
                ' and empty message and conversation ids.
                CheckOpenedEmailCache(oXML, internetMessageId, conversationId, success, AutomationSettings.FirmGUID.ToString)
                ' FirstOrDefault returns Nothing when there is no CallBack element, so a callback
                ' is registered only when the request carries one. It is keyed by the
                ' Code_Document text.
                If Not IsNothing(oXML.Elements("CallBack").FirstOrDefault) Then
                    AddCallBack(oXML.Elements("Code_Document").Value, oXML.Elements("CallBack").FirstOrDefault)
                End If
                IsTeamsEnabled = BrilaTro.Tools.XML.ReturnValueFromNode(oXML, "MicrosoftTeamsEnabled", "").ToBoolean
            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try
        End Sub

        ''' <summary>
        ''' Resolves the record id to a mail item through GetEmailByRecordId, displays it, and
        ''' returns its internet message id and conversation id through the ByRef parameters. Any
        ''' exception is logged and gives False, which makes OpenEmail open the file instead. The
        ''' ByRef values are not reset on failure.
        ''' </summary>
        Private Function OpenByEmailGuid(emailId As String, ByRef internetMessageId As String, ByRef conversationId As String) As Boolean
            Try
                Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = GetEmailByRecordId(emailId)
                If mailItem IsNot Nothing Then
                    mailItem.Display()
                    mailItem.GetInspector.Activate()
                    ' The internet message id is read through PropertyAccessor by its MAPI
                    ' property tag. If the property cannot be read, the exception sends the method
                    ' to the False path.
                    internetMessageId = CStr(mailItem.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x1035001F"))
                    conversationId = mailItem.ConversationID
                    Return True
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Replaces any cached entry for the same document GUID: the old entry is removed first,
        ''' then a new PelvaVikInfo is built from the XML and from the values found while opening.
        ''' IsMatterBased is set to True for every entry built here. Errors are only logged, so a
        ''' caching failure never interrupts the open.
        ''' </summary>
        Private Sub CheckOpenedEmailCache(oXML As XElement, internetMessageId As String, conversationId As String, openedFromMailbox As Boolean, firmGuid As String)
            Try
                Dim cachedEmail = TryToGetEmailInfoFromCache(oXML.Elements("Code_Document").Value.ToGUID)
                If (cachedEmail IsNot Nothing) Then
                    RemovePelvaVikMatterDetails(cachedEmail)
                End If

                Dim newEmail As New PelvaVikInfo() With {
                .DocumentGUID = oXML.Elements("Code_Document").Value.ToGUID,
                .MatterFileNumber = oXML.Elements("FileNumber").Value,
                .MatterGuid = oXML.Elements("MatterId").Value.ToGUID,
                .IsBillable = oXML.Elements("Billable").Value.ToBoolean,
                .IsMatterBased = True,
                .IsOpenedFromMailbox = openedFromMailbox,
                .InternetMessageId = internetMessageId,
                .ConversationId = conversationId,
                .FirmGuid = New Guid(firmGuid),
                .EmailDateTime = Nothing
                }

                AddPelvaVikMatterDetails(newEmail)
            Catch ex As Exception
                _logger.Error(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Opens the attachment file named by Current_Path. Returns Failure when the file is
        ''' missing or an exception occurs. Billable data is read from the XML before the file is
        ''' launched, and Success is set only after Process.Start returns.
        ''' </summary>
        Public Function OpenAttachment(oXMLFile As XElement) As LEAPFunctionResult
            OpenAttachment = LEAPFunctionResult.Failure
            Try

                If File.Exists(oXMLFile.Elements("Current_Path").Value) Then
                    AutotimeAttachment.GetBillableAttachmentDataFromXML(oXMLFile)
                    System.Diagnostics.Process.Start(oXMLFile.Elements("Current_Path").Value)
                    OpenAttachment = LEAPFunctionResult.Success

                End If

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try
        End Function

        ''' <summary>
        ''' Records an opened attachment through the resolved IBillableAttachmentsService, stamped
        ''' with the current time, then launches filePath with its associated application. Any
        ''' exception is logged and gives False, in which case the caller leaves its Cancel flag
        ''' unset.
        ''' </summary>
        Private Function OpenBillableAttachment(talveRexumentId As String, matterId As String, filename As String, filePath As String) As Boolean
            Try
                Dim service As Services.Contracts.IBillableAttachmentsService = (Services.DI.ServiceLocator.Resolve(Of Services.Contracts.IBillableAttachmentsService))
                Dim billableAttachment As New Services.Contracts.Models.BillableAttachment()
                billableAttachment.DateTimeOpen = DateTimeOffset.Now
                billableAttachment.EmailDocumentId = talveRexumentId
                billableAttachment.FileName = filename
                billableAttachment.FilePath = filePath
                billableAttachment.MatterId = matterId
                service.WriteBillableAttachmentFile(billableAttachment)
                Process.Start(billableAttachment.FilePath)
                Return True
            Catch ex As Exception
                _logger.Error(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Logs data of opening email attachment autotime
        ''' </summary>
        Public Sub EmailAttachmentOpenEvent(attachment As Microsoft.Office.Interop.Outlook.Attachment, parentMailItem As Microsoft.Office.Interop.Outlook.MailItem, ByRef Cancel As Boolean)
            ' Cancel is ByRef: setting it True tells the caller the attachment has already been
            ' opened by one of the paths below. Nothing happens unless attachment autotime is
            ' enabled, time tracking is on, and the parent mail carries both a matter id and a
            ' document id. Billability falls back to AutoTimeEnabled when the item has no stored
            ' value. It is only passed on in the PDF branch.
            If My.OutlookSettings.EnableAutotimeForAttachments Then
                Try
                    Dim mailItemPropertyChecker = New ItemPropertyChecker()
                    Dim itemIsBillable = mailItemPropertyChecker.IsItemBillable(parentMailItem)
                    If Not itemIsBillable.HasValue Then
                        itemIsBillable = AutomationSettings.AutoTimeEnabled
                    End If

                    If AutomationSettings.TimeTrackingEnabled Then
                        Dim matterId = mailItemPropertyChecker.GetItemMatterId(parentMailItem)
                        Dim documentId = mailItemPropertyChecker.GetItemDocumentId(parentMailItem)
                        Dim opened As Boolean = False

                        If Not String.IsNullOrEmpty(matterId) AndAlso Not String.IsNullOrEmpty(documentId) Then
                            Dim attachmentAsFile As New System.IO.FileInfo(attachment.FileName)
                            ' The extension is lower-cased, so ".DOCX" and ".docx" take the same
                            ' branch. A name without an extension falls through to Case Else.
                            Dim att As String = attachmentAsFile.Extension.ToLower

                            ' Word, Excel and CSV files are opened from Outlook's temporary copy,
                            ' and .msg and .eml pass DisplayName as the path. PDFs go to the PDF
                            ' request together with the matter XML. Everything else is handed to
                            ' the process monitor and always counted as opened.
                            Select Case att
                                Case ".doc", ".docx", ".xls", ".xlsx", ".csv"
                                    opened = OpenBillableAttachment(documentId, matterId, attachment.FileName, attachment.GetTemporaryFilePath())
                                Case ".msg", ".eml"
                                    opened = OpenBillableAttachment(documentId, matterId, attachment.FileName, attachment.DisplayName)
                                Case ".pdf"
                                    ' Only a True reply from SendOpenAttachmentPDFRequest counts
                                    ' as opened. On False, Cancel is set to False.
                                    If New ElriZa.Services.Communication.JSONtoLeap().SendOpenAttachmentPDFRequest(documentId, String.Empty, matterId, attachment.GetTemporaryFilePath, attachmentAsFile.Name, itemIsBillable.Value, My.DirectoryPaths.PDF2LeapPath.FullName, My.Matters.MatterInformation.GetMatterXML(New Guid(matterId))) Then
                                        opened = True
                                    End If

                                Case Else
                                    Call New ElriZa.Services.Communication.LEAPProcessMonitor(My.FilePaths.LeapProcessMonitorPath.FullName).SendRequest(attachment.GetTemporaryFilePath(), attachment.FileName, matterId, documentId, True)
                                    opened = True
                            End Select

                            ' Cancel is assigned only in this branch. When the matter id or
                            ' document id is missing, or an exception occurs, the caller's value
                            ' is left as it was.
                            Cancel = opened
                        End If
                    End If
                Catch ex As Exception
                    _logger.Error(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Central dispatcher for inspector and ribbon events. Untracked items are ignored unless
        ''' the event launches email assignment; then the item is registered through
        ''' Outlook.NewInspector and looked up again. In view mode, the listed editing events set
        ''' bCancel, show a message and stop. Errors whose message mentions a moved or deleted item,
        ''' or an unsupported operation, are logged but not shown.
        ''' </summary>
        Public Sub EmailEvent(oMailItem As Object, iEvent As EmailEvents, ByRef bCancel As Boolean)
            Dim oPelvaVik As PelvaVik = Nothing
            Try

                'If the email has not been found then add and then quit the routine
                If GetItemFromCollection(oMailItem, oPelvaVik) = LEAPFunctionResult.Failure Then
                    If iEvent = EmailEvents.LaunchInspectorEmailAssignment OrElse iEvent = EmailEvents.LaunchInspectorEmailAssignmentWithTime Then
                        Outlook.NewInspector(oMailItem)
                        GetItemFromCollection(oMailItem, oPelvaVik)
                    Else
                        GoTo CleanExit
                    End If
                End If


                'Check the inView Mode of the signature
                If oPelvaVik.InViewMode = True Then

                    ' Or evaluates every comparison. LaunchInspectorEmailAssignmentWithTime is not
                    ' in the list, so that event is still allowed in view mode.
                    If iEvent = EmailEvents.InsertField Or iEvent = EmailEvents.LaunchInspectorContactDialog Or _
                       iEvent = EmailEvents.LaunchInspectorEmailAssignment Or iEvent = EmailEvents.SaveAndCloseDraft Or _
                       iEvent = EmailEvents.SaveNewTimeEntry Or iEvent = EmailEvents.SendWithTimeEntry Or iEvent = EmailEvents.Send Or _
                       iEvent = EmailEvents.UpdateEmail Then

                        bCancel = True
                        MsgBox("Email Functionality cannot be used when the email Is in view mode.", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, _
                               AutomationSettings.ApplicationName)
                        GoTo CleanExit
                    End If
                End If


                Select Case iEvent

                    Case EmailEvents.Close
                        oPelvaVik.MailItem_Close(bCancel)

                    Case EmailEvents.CancelPrecedent
                        oPelvaVik.CancelPrecedent(True)

                    Case EmailEvents.InspectorActivate
                        oPelvaVik.Inspector_Activate()

                    ' Attachment billing info is sent before Inspector_Close runs.
                    Case EmailEvents.InspectorClose
                        oPelvaVik.SendAttachmentBillingInfo()
                        oPelvaVik.Inspector_Close()

                    Case EmailEvents.InspectorDeactivate
                        oPelvaVik.Inspector_Deactivate()

                    Case EmailEvents.LaunchInspectorContactDialog
                        oPelvaVik.ShowContactDialog(True, False)

                    Case EmailEvents.Open
                        oPelvaVik.MailItem_Open(bCancel)

                    Case EmailEvents.SaveAndClosePrecedent
                        oPelvaVik.SaveAndClosePrecedent()

                    Case EmailEvents.Send
                        oPelvaVik.MailItem_Send(bCancel)


                    Case EmailEvents.ShowEmailProperties
                        ' The properties viewer is given the PelvaVik object itself, not the mail
                        ' item.
                        BrilaTro.Public.PublicInformation.ShowObjectProperties(oPelvaVik)

                    Case EmailEvents.CancelDraft
                        oPelvaVik.CancelDraft(True, True, False, False, False)
                    Case EmailEvents.SaveDraft
                        oPelvaVik.SaveDraft(False, True)
                    Case EmailEvents.SaveAndCloseDraft
                        oPelvaVik.SaveDraft(True, True)
                    Case EmailEvents.UpdateEmail
                        oPelvaVik.RequestUpdate()
                        oPelvaVik.ShowFieldCodes = True

                    Case EmailEvents.SaveNewTimeEntry
                        oPelvaVik.SaveNewTimeEntry(False)

                    Case EmailEvents.SendWithTimeEntry
                        oPelvaVik.SaveNewTimeEntry(True)

                    Case EmailEvents.ToggleBillable
                        oPelvaVik.IsBillable = Not oPelvaVik.IsBillable
                        ' The explorer entry is matched on the mail item's EntryId. When no
                        ' explorer entry matches, only the tracked item changes.
                        SetBillable(oPelvaVik.MailItem.EntryId, oPelvaVik.IsBillable)

                    Case EmailEvents.Forward, EmailEvents.Reply, EmailEvents.ReplyAll
                        'When a user has activated the Forward, Reply or Reply All for a Leap email, 
                        ' we need to set the parents autotime recording status to false
                        ChangeParentAutoTimeRecordingStatus(oPelvaVik.ParentInternetMessageId, False)
                    Case EmailEvents.SendToTeams
                        oPelvaVik.SendToTeams()
                End Select

            Catch ex As Exception
                _logger.Error(ex)
                ' Matching is on message text, so these two cases are silenced only while the
                ' exception text contains those exact phrases.
                If Not ex.Message.Contains("moved or deleted") AndAlso Not ex.Message.Contains("does not support this operation") Then
                    Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
                End If
            End Try

CleanExit:
            oPelvaVik = Nothing
        End Sub

        ''' <summary>
        ''' FirstOrDefault takes the first entry with that EntryId. If the explorer cache has none,
        ''' nothing changes.
        ''' </summary>
        Private Sub SetBillable(entryId As String, billable As Boolean)
            ' If the PelvaVik is an opened or assigned LEAP email and if the Entry ID matches, then we set the billable status of the email that is selected then.
            ' This is done so that the changes are immediately notified to the user and there is no need of news fetch from the DB.
            Dim pelvaVikInfo = Outlook.SelectedPelvaVikFromExplorerMatterDetails.Where(Function(e) e.EntryId = entryId).FirstOrDefault
            If (pelvaVikInfo IsNot Nothing) Then
                pelvaVikInfo.IsBillable = billable
            End If
        End Sub

        ''' <summary>
        ''' Placeholder links are taken out of the HTML body before their ids are dropped from
        ''' ObvoLioIds. Ids not in the list are skipped by Remove, and untracked items are left
        ''' unchanged.
        ''' </summary>
        Public Sub RemoveObvoLioAttachments(oCurrentItem As Object, documentIds As List(Of String))
            Dim oPelvaVik As PelvaVik = Nothing

            Try

                If GetItemFromCollection(oCurrentItem, oPelvaVik) = LEAPFunctionResult.Success Then
                    ' The body is read, passed through RemovePlaceholderLinksFromBody and assigned
                    ' back in one step. The HTML body is therefore written once, however many ids
                    ' are removed.
                    oPelvaVik.MailItem.HTMLBody = BrilaTro.ObvoLio.Share.ObvoLio.RemovePlaceholderLinksFromBody(oPelvaVik.MailItem.HTMLBody, documentIds)
                    For Each documentId In documentIds
                        oPelvaVik.ObvoLioIds.Remove(documentId)
                    Next
                End If

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try
        End Sub

        ''' <summary>
        ''' Determines the visibility of the Email Group
        ''' </summary>
        ''' <param name="oCurrentItem">Current Item Within Outlook</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Function EmailGroupVisible(oCurrentItem As Object) As Boolean
            ' Defaults to True, so the group stays visible when the item is untracked or an
            ' exception is shown. Only a tracked item can hide it, through GetGroupVisibility.
            EmailGroupVisible = True

            Dim oPelvaVik As PelvaVik = Nothing

            Try
                If GetItemFromCollection(oCurrentItem, oPelvaVik) = LEAPFunctionResult.Success Then
                    _logger.Debug("failedToGetLeapProperty: " & oPelvaVik.FailedToGetLeapProperty)
                    Return oPelvaVik.GetGroupVisibility
                End If

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try
        End Function

        ''' <summary>
        ''' Returns Properties for the Current Email Item
        ''' </summary>
        ''' <param name="oCurrentItem">Current Outlook Inspector Item</param>
        ''' <param name="iInfo">Information Required</param>
        ''' <returns>Object Depending on what is asked for</returns>
        ''' <remarks></remarks>
        Public Function EmailInformation(oCurrentItem As Object, iInfo As EmailInformationType, Optional resourceSet As System.Resources.ResourceSet = Nothing, Optional defaultResourceSet As System.Resources.ResourceSet = Nothing) As Object
            ' Returns Nothing when the item is untracked, when an exception is shown, or for an
            ' EmailInformationType with no branch. The typed wrappers below convert that Nothing
            ' to their return type's default.
            Dim oPelvaVik As PelvaVik = Nothing
            Dim oResult As Object = Nothing

            Try
                If GetItemFromCollection(oCurrentItem, oPelvaVik) = LEAPFunctionResult.Failure Then GoTo CleanExit

                Select Case iInfo
                    Case EmailInformationType.IsMatterBased
                        oResult = oPelvaVik.IsMatterBased

                    Case EmailInformationType.MatterNumber
                        oResult = oPelvaVik.MatterFileNumber

                    Case EmailInformationType.ExternalMessage
                        oResult = oPelvaVik.IsExternalMessage

                    Case EmailInformationType.IsPrecedent
                        oResult = oPelvaVik.IsPrecedent

                    ' Gives the same value as ExternalMessage: both read IsExternalMessage from
                    ' the tracked item.
                    Case EmailInformationType.HasEmailBeenOpenedFromFileSystem
                        oResult = oPelvaVik.IsExternalMessage

                    Case EmailInformationType.GetAssignMatterButtonLabel
                        oResult = GetAssignToMatterButtonLabel(resourceSet, defaultResourceSet, oPelvaVik.IsMatterBased, oPelvaVik.MatterFileNumber)

                    Case EmailInformationType.GetEmailMatterGlobalGUID
                        oResult = oPelvaVik.MatterGUID

                    Case EmailInformationType.GetEmailGuid
                        oResult = oPelvaVik.DocumentGUID

                    Case EmailInformationType.FieldCodesVisible
                        oResult = oPelvaVik.ShowFieldCodes

                    Case EmailInformationType.AllowDefaultFields
                        oResult = oPelvaVik.AllowDefaultFields

                    Case EmailInformationType.EmailInViewMode
                        oResult = oPelvaVik.InViewMode

                    Case EmailInformationType.EmailSource
                        oResult = oPelvaVik.Source

                    Case EmailInformationType.IsBillable
                        oResult = oPelvaVik.IsBillable

                    Case EmailInformationType.IsTimeRecordedMatter
                        oResult = oPelvaVik.IsTimeRecordedMatter

                    Case EmailInformationType.IsTimeTrackerOverridden
                        oResult = oPelvaVik.IsTimeTrackerOverridden

                    Case EmailInformationType.CanBeModified
                        oResult = oPelvaVik.CanBeModified
                End Select
            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try

CleanExit:
            oPelvaVik = Nothing
            Return oResult
        End Function
        ''' <summary>
        ''' Asks for confirmation before detaching the email from its matter. IsOpenedFromMailbox is
        ''' first copied from the opened-email cache entry with the same DocumentGUID, so the value
        ''' is in place before RemoveMatterDetails runs. The toolbar is refreshed only when neither
        ''' MoveAssignedEmail nor CloseAssignedEmail is on.
        ''' </summary>
        Public Sub EmailRemoveMatterDetails(oCurrentItem As Object)
            Dim sFileNumber As String = String.Empty
            Dim email As PelvaVik = Nothing

            Try
                If GetItemFromCollection(oCurrentItem, email) = LEAPFunctionResult.Success Then
                    sFileNumber = email.MatterFileNumber
                    Dim filteredMatterDetails = Outlook.OpenedPelvaVikMatterDetails.Where(Function(e) e.DocumentGUID = email.DocumentGUID).FirstOrDefault
                    If filteredMatterDetails IsNot Nothing Then
                        email.IsOpenedFromMailbox = filteredMatterDetails.IsOpenedFromMailbox
                    End If

                    If MsgBox("Remove this email from Matter '" & sFileNumber & "' ?", MsgBoxStyle.YesNo Or
                       MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground, AutomationSettings.ApplicationName) = MsgBoxResult.Yes Then
                        email.RemoveMatterDetails()
                        If My.OutlookSettings.MoveAssignedEmail = False And My.OutlookSettings.CloseAssignedEmail = False Then
                            RaiseEvent EnableDisableToolbar(email.MailItem)
                        End If

                    End If
                End If

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try
        End Sub
        ''' <summary>
        ''' EmailInformation returns Nothing for untracked items, which converts to False here. The
        ''' other Boolean wrappers below follow the same rule.
        ''' </summary>
        Public Function IsBillable(oCurrentItem As Object) As Boolean
            Return EmailInformation(oCurrentItem, EmailInformationType.IsBillable)
        End Function
        Public Function IsTimeRecordedMatter(oCurrentItem As Object) As Boolean
            Return EmailInformation(oCurrentItem, EmailInformationType.IsTimeRecordedMatter)
        End Function
        Public Function IsTimeTrackerOverridden(oCurrentItem As Object) As Boolean
            Return EmailInformation(oCurrentItem, EmailInformationType.IsTimeTrackerOverridden)
        End Function
        Public Function GetAssignMatterButtonLabel(oCurrentItem As Object, resourceSet As System.Resources.ResourceSet, defaultResourceSet As System.Resources.ResourceSet) As String
            Return EmailInformation(oCurrentItem, EmailInformationType.GetAssignMatterButtonLabel, resourceSet, defaultResourceSet)
        End Function
        ''' <summary>
        ''' Returning Nothing from a function typed Guid yields Guid.Empty, so untracked items give
        ''' Guid.Empty. GetEmailMatterGlobalGUID below behaves the same way.
        ''' </summary>
        Public Function GetEmailGuid(ByVal oCurrentItem As Object) As Guid
            Dim oGuid As Object = EmailInformation(oCurrentItem, EmailInformationType.GetEmailGuid)

            If oGuid Is Nothing Then
                Return Nothing
            Else
                Return oGuid
            End If
        End Function

        ''' <summary>
        ''' An untracked item yields Nothing, which converts to the LEAPSource value zero.
        ''' </summary>
        Public Function EmailSource(ByVal oCurrentItem As Object) As LEAPSource
            Return EmailInformation(oCurrentItem, EmailInformationType.EmailSource)
        End Function

        Public Function GetEmailMatterGlobalGUID(ByVal oCurrentItem As Object) As Guid
            Dim oGuid As Object = EmailInformation(oCurrentItem, EmailInformationType.GetEmailMatterGlobalGUID)
            If oGuid Is Nothing Then
                Return Nothing
            Else
                Return oGuid
            End If
        End Function

        Public Function HasEmailBeenOpenedFromFileSystem(ByVal oCurrentItem As Object) As Boolean
            Return EmailInformation(oCurrentItem, EmailInformationType.HasEmailBeenOpenedFromFileSystem)
        End Function

        Public Function IsEmailMatterBased(ByVal oCurrentItem As Object) As Boolean
            Return EmailInformation(oCurrentItem, EmailInformationType.IsMatterBased)
        End Function

        Public Function CanEmailBeModified(ByVal oCurrentItem As Object) As Boolean
            Return EmailInformation(oCurrentItem, EmailInformationType.CanBeModified)
        End Function

        Public Function IsEmailPrecedent(ByVal oCurrentItem As Object) As Boolean
            Return EmailInformation(oCurrentItem, EmailInformationType.IsPrecedent)
        End Function

        Public Function AllowDefaultFields(ByVal oCurrentItem As Object) As Boolean
            Return EmailInformation(oCurrentItem, EmailInformationType.AllowDefaultFields)
        End Function

#End Region

#Region "Email Functions"


        ''' <summary>
        ''' Target of the MatterDetailsChanged subscriptions made in AssignEmailToMatter. It
        ''' re-raises the toolbar event for the changed item.
        ''' </summary>
        Private Sub RefreshEmailUI(oMailItem As Object)
            RaiseEvent EnableDisableToolbar(oMailItem)
        End Sub

        ''' <summary>
        ''' Assigns the requested email to the matter given in the XML.
        ''' </summary>
        ''' <param name="oXML">XElement containing information</param>
        ''' <returns>Success if the email was assigned</returns>
        Public Function RequestEmail(oXML As XElement) As LEAPFunctionResult
            Dim oCurrentEmail As Object = Nothing
            Dim matterId As Guid = New Guid()

            RequestEmail = LEAPFunctionResult.Failure

            Try
                ' GoTo CleanExit jumps out of the Try, which still runs Finally. The result stays
                ' Failure for a missing item, a non-mail item or any exception.
                If Not IsNothing(oXML) Then

                    'Next get the Requested Email using the Outlook GUID
                    oCurrentEmail = GetItemFromId(oXML.Elements("E_Mail_Outlook_GUID").Value, True)

                    If IsNothing(oCurrentEmail) Then
                        _logger.Debug("Could not find requested mail item.")
                        GoTo CleanExit
                    End If

                    ' Class is read late-bound. Any item class other than mail is refused with a
                    ' message naming its subject.
                    If oCurrentEmail.Class <> Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                        MsgBox($"""{oCurrentEmail.Subject}"" is not an email and will not be added to the matter.")
                        GoTo CleanExit
                    End If

                    ' New Guid throws for text that is not a GUID. The exception lands in the
                    ' catch, and the result stays Failure.
                    matterId = New Guid(oXML.Elements("MatterId").Value)

                    ' Using disposes the PelvaVik at End Using, after the matter details and any
                    ' draft XML have been sent.
                    Using oPelvaVik = New PelvaVik(oCurrentEmail)
                        oPelvaVik.DateOpened = Nothing

                        If Not IsNothing(oXML.Elements("CallBack").FirstOrDefault) Then
                            oPelvaVik.CallBack = oXML.Elements("CallBack").FirstOrDefault
                        End If
                        Dim matterFileNumber = Matters.MatterInformation.GetMatterFileNumber(matterId)
                        _logger.Info($"Email {oPelvaVik.Name} has been assigned to matter {matterFileNumber}- {matterId} due to RequestEmail")
                        oPelvaVik.SetActualMatterBasedDetail(matterFileNumber, matterId, "", False, False)

                        ' Only drafts send save-draft XML here. Other emails rely on
                        ' SetActualMatterBasedDetail alone.
                        If oPelvaVik.SendType = "Draft" Then
                            SendLEAPSaveDraftXML(oPelvaVik, False, Nothing, True, True)
                        End If
                    End Using
                    RequestEmail = LEAPFunctionResult.Success
                End If

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                oCurrentEmail = Nothing
            End Try

CleanExit:
            _logger.Debug("RequestEmail: " & RequestEmail.ToString)
        End Function
        ''' <summary>
        ''' Opens the attachments form for a tracked email. When DocListSource is 0, the application
        ''' must be running; otherwise the user is told and nothing opens. Other sources skip that
        ''' check.
        ''' </summary>
        Public Sub ShowEmailAttachments(oCurrentItem As Object, oAttachmentFormat As FileRequest.FileRequestFormat)
            Dim email As PelvaVik = Nothing

            Try

                If GetItemFromCollection(oCurrentItem, email) = LEAPFunctionResult.Failure Then Exit Sub


                If AutomationSettings.DocListSource = 0 Then
                    If Not AutomationSettings.ApplicationRunning(False, "") Then
                        MsgBox("Please ensure " & AutomationSettings.ApplicationName & " is running before requesting attachments for this matter.", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, AutomationSettings.ApplicationName)
                        Exit Sub
                    End If
                End If

                email.ShowAttachmentsForm(oAttachmentFormat)

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try
        End Sub


        ''' <summary>
        ''' Saves a Precedent and updates it in the Leap Document folder
        ''' </summary>
        ''' <param name="oXML">Xml containing the information to update the precedents</param>
        ''' <returns>Successfully Updated</returns>
        ''' <remarks></remarks>
        Public Function UpdatePrecedent(oXML As XElement) As LEAPFunctionResult
            Dim sDocumentGuid As String
            Dim oTalveRexument As PelvaVik = Nothing
            ' ResetTimeout runs first, so the request timer cannot expire while the update is
            ' processed. Every GoTo CleanExit still passes through Finally, which clears
            ' OutlookActionInProgress whether the update succeeded or not. It also refreshes the
            ' toolbar when an item was found.
            UpdatePrecedent = LEAPFunctionResult.Failure

            Try
                'Reset the Timeout before checking the XML
                ResetTimeout()
                'Check the XML
                If IsNothing(oXML) Then GoTo CleanExit

                'Get Document Guid from XML
                sDocumentGuid = oXML.Elements("Code_Document").Value

                'Check that the result is a Guid
                If sDocumentGuid.IsGUID = False Then GoTo CleanExit

                'Get the TalveRexument from the collecting
                If GetItemFromCollection(sDocumentGuid.ToGUID, oTalveRexument) = LEAPFunctionResult.Failure Then GoTo CleanExit

                'Set the Merge File Path for Merge File Attachments
                oTalveRexument.MergeFilePath = oXML.Elements("Merge_File_Path").Value.ToFileInfoObject

                ' Runs before Update(oXML). It can block for about 30 seconds while waiting for
                ' the matter JSON file.
                UpdateJSDocumentVariables(oTalveRexument.GetWordDocumentObject, oTalveRexument.MatterGUID)

                'Now Update the Precedent
                If oTalveRexument.Update(oXML) = LEAPFunctionResult.Failure Then GoTo CleanExit

                ' Reached only after a successful Update. When CheckFieldsOnClosing is set, the
                ' precedent is saved and closed through the same EmailEvent path that a ribbon
                ' click uses.
                If oTalveRexument.CheckFieldsOnClosing = True Then SaveAndClosePrecedent(oTalveRexument.MailItem)

                'Set Function Result
                UpdatePrecedent = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                'Reset Status Bar
                OutlookActionInProgress = EmailEvents.None

                If Not IsNothing(oTalveRexument) Then
                    RaiseEventEnableDisableToolbar(oTalveRexument.MailItem)
                End If

                'Release the TalveRexument
                oTalveRexument = Nothing
            End Try

CleanExit:
            _logger.Debug("UpdateTemplate: " & UpdatePrecedent.ToString)
        End Function

        ''' <summary>
        ''' Updates variables in customised ms word document
        ''' </summary>
        ''' <param name="wordDocument">Ms Word document</param>
        ''' <param name="matterGUID">Corresponding matter GUID</param>
        ''' <remarks></remarks>
        Public Sub UpdateJSDocumentVariables(wordDocument As Microsoft.Office.Interop.Word.Document, matterGUID As Guid)
            ' Polls once a second, up to 30 times, for the matter JSON file, then fills every Word
            ' variable whose name contains "JS." from that JSON. An empty matter GUID skips
            ' everything. If the file is still missing after the wait, the exception raised is
            ' caught and shown below.
            Dim docVariables As List(Of Object) = New List(Of Object)()
            Try
                If matterGUID <> Guid.Empty Then
                    Dim filePath = My.FilePaths.MatterJSON(matterGUID).FullName
                    ' waitTimeInMiliseconds is used as the attempt limit. The result is 30
                    ' attempts with a 1000 ms sleep each.
                    Dim maxRetries As Integer = 0, waitTimeInMiliseconds As Integer = 30
                    Dim fileExists As Boolean = File.Exists(filePath)
                    While Not fileExists AndAlso maxRetries < waitTimeInMiliseconds
                        fileExists = File.Exists(filePath)
                        maxRetries += 1
                        Threading.Thread.Sleep(1000)
                    End While

                    If Not fileExists Then
                        Throw New ApplicationException("The selected matter is not yet downloaded.")
                    End If

                    'read matter json content
                    Dim matterJSON As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(File.ReadAllText(filePath))
                    If IsNothing(matterJSON) Then Exit Sub

                    For Each documentVariable As Object In wordDocument.Variables
                        ' Not (x = False) equals x, so this selects variables whose names contain
                        ' "JS." anywhere, not only as a prefix.
                        If Not documentVariable.Name.Contains("JS.") = False Then
                            ' Example: the variable "JS.Client.Name" gives the path "Client.Name".
                            ' If that path is found, the variable named "JS." plus the token Path
                            ' is set to the token's text; otherwise the original variable is set
                            ' to a verified empty value. Replace removes every "JS." occurrence. A
                            ' path that resolves to an object or array fails the JValue conversion
                            ' and ends the loop in the catch.
                            Dim valueToken As Newtonsoft.Json.Linq.JValue = matterJSON.SelectToken(documentVariable.Name.ToString.Replace("JS.", ""))
                            If IsNothing(valueToken) Then
                                BrilaTro.DocumentVariable.WordDocumentVariableTools.SetDocumentVariable(wordDocument, documentVariable.Name, Word.WordMiscellaneous.VerifyStringValue(String.Empty))
                            Else
                                BrilaTro.DocumentVariable.WordDocumentVariableTools.SetDocumentVariable(wordDocument, "JS." & valueToken.Path, Word.WordMiscellaneous.VerifyStringValue(CStr(valueToken.Value)))
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try
        End Sub

        ''' <summary>
        ''' Untracked items get a new PelvaVik that is not added to the collection, so fields can
        ''' still be toggled on them.
        ''' </summary>
        Public Sub ToggleFields(oMailItem As Object)
            Dim oPelvaVik As PelvaVik = Nothing

            Try
                If GetItemFromCollection(oMailItem, oPelvaVik) = LEAPFunctionResult.Failure Then
                    oPelvaVik = New PelvaVik(oMailItem)
                End If

                oPelvaVik.ToggleFields()
            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                oPelvaVik = Nothing
            End Try
        End Sub
        ''' <summary>
        ''' Assigns selected attachments to a matter. With one attachment and bChangeName set, the
        ''' user can rename it first. The assign-to-matter dialog is then shown, and each
        ''' non-embedded attachment is sent with the chosen matter, folder and billable flag.
        ''' Failures inside the dialog section are only logged at debug level.
        ''' </summary>
        Public Sub AssignAttachments(oAttachmentSelection As Object, Optional bChangeName As Boolean = False)
            Dim sArguements As String = String.Empty
            Dim oAttachments As New List(Of LEAPAttachment)
            Dim sAttachmentExtension As String = String.Empty

            Try

                If IsNothing(oAttachmentSelection) Then
                    MsgBox("No Emails with Attachments have been selected", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, AutomationSettings.ApplicationName)
                    Exit Sub
                End If

                If CreateAttachmentCollection(oAttachments, sArguements, oAttachmentSelection) = LEAPFunctionResult.Failure Then Exit Sub

                ' And evaluates both sides. A cancelled rename dialog ends the method with nothing
                ' assigned.
                If oAttachments.Count = 1 And bChangeName = True Then
                    Using fRename As New fRenameAttachment
                        fRename.CurrentName = oAttachments.Item(0).AttachmentName

                        If fRename.CurrentName IsNot Nothing Then
                            ' The original extension is kept: renaming "scan.pdf" to "invoice"
                            ' gives "invoice.pdf".
                            sAttachmentExtension = IO.Path.GetExtension(fRename.CurrentName)
                        End If

                        If fRename.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

                        oAttachments.Item(0).AttachmentName = fRename.NewName & sAttachmentExtension
                    End Using
                End If

                Try
                    ' The dialog mode follows the single attachment's extension. Several
                    ' attachments, or any other extension, use SourceApp.Others.
                    Dim sourceApp As Robin.AssignToMatter.SourceApp = Robin.AssignToMatter.SourceApp.Others
                    Dim sourceDocumentName As String = String.Empty
                    If (oAttachments.Count = 1) Then
                        sourceDocumentName = oAttachments.Item(0).AttachmentName
                        Select Case oAttachments.Item(0).AttachmentExtension.ToLower()
                            Case ".docx", ".doc"
                                sourceApp = Robin.AssignToMatter.SourceApp.Word
                            Case ".xlsx", ".xls"
                                sourceApp = Robin.AssignToMatter.SourceApp.Excel
                            Case ".msg", ".eml"
                                sourceApp = Robin.AssignToMatter.SourceApp.Outlook
                        End Select
                    End If

                    BrilaTro.Tools.StatusForm.StatusFormShow("Loading Matters...")
                    Dim uiService = New Robin.Facade.UIApplicationFacadeService()
                    Dim input = New Robin.AssignToMatter.AssignToMatterInput()
                    input.StaffId = Staff.Staff.StaffGUID.ToString
                    input.AuthToken = Modules.Auth.LeapAuth.GetAuthToken
                    input.Mode = sourceApp

                    input.WindowTitle = AutomationSettings.ApplicationName
                    input.WindowIcon = AutomationSettings.ApplicationIcon
                    input.DocumentName = sourceDocumentName
                    input.IsAutotimeEnabled = BrilaTro.Public.PublicInformation.AutoTimeEnabled
                    ' IsAutotimeEnabled and IsBillable both start from the same AutoTimeEnabled
                    ' flag.
                    input.IsBillable = BrilaTro.Public.PublicInformation.AutoTimeEnabled
                    ' Saved form settings restore the last sort, filter, short-name choice and
                    ' default folders. When none are saved, these inputs are left unset.
                    Dim formSetting = AutomationSettings.GetFormSettings("fAssignToMatter-v2")
                    If (formSetting IsNot Nothing) Then
                        input.SortMemberPath = formSetting.Element("SortMemberPath")?.Value
                        input.SortDirection = CType(formSetting.Element("SortDirection")?.Value, System.ComponentModel.ListSortDirection)
                        input.SelectedMatterFilter = formSetting.Element("Filter")?.Value
                        input.IsShortName = formSetting.Element("IsShortName")?.Value.ToBoolean
                        input.DefaultFolders = AutomationSettings.GetDefaultFolders(formSetting, sourceApp)
                    End If
                    ' StatusFormHide is passed to the dialog as a callback, rather than called
                    ' here, to close the status form shown above.
                    Dim callback = New Action(AddressOf BrilaTro.Tools.StatusForm.StatusFormHide)
                    Dim output = uiService.ShowAssignToMatterDialog(input, callback)

                    If (output IsNot Nothing) Then

                        If (Not String.IsNullOrEmpty(output.MatterId)) Then
                            For Each oAttachment In oAttachments
                                ' For a single attachment, a non-blank name returned by the dialog
                                ' replaces the attachment name. With several attachments, each
                                ' keeps its own name.
                                If (oAttachments.Count = 1 AndAlso Not String.IsNullOrWhiteSpace(output.DocumentName)) Then
                                    sourceDocumentName = output.DocumentName
                                Else
                                    sourceDocumentName = oAttachment.AttachmentName
                                End If
                                If (Not oAttachment.EmbeddedAttachment) Then
                                    SendLEAPAttachmentsXML(oAttachment, sourceDocumentName, output.MatterFileNumber, output.MatterId.ToString, output.FolderId, output.IsBillable)
                                End If
                            Next
                        End If
                        ' Saved whenever the dialog returns a result, even when no matter was
                        ' chosen, and always under SourceApp.Outlook.
                        AutomationSettings.SetSaveToMatterFormSettings(output.SelectedFilter, output.SortDirection, output.SortMemberPath, output.IsShortName, Robin.AssignToMatter.SourceApp.Outlook, output.MatterId, output.FolderId)

                    End If
                Catch ex As Exception
                    _logger.Debug(ex)
                End Try

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                oAttachments = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Wraps each selected attachment and appends sender and subject from the selection's
        ''' parent to the search string. Returns Failure, with a message, when the selection is
        ''' empty; an exception also gives Failure.
        ''' </summary>
        Private Function CreateAttachmentCollection(ByRef oAttachments As List(Of LEAPAttachment), ByRef sSuggestedSearchString As String, ByRef oAttachmentSelection As Object) As LEAPFunctionResult
            CreateAttachmentCollection = LEAPFunctionResult.Failure
            Dim oPelvaViks As New List(Of PelvaVik)

            Try

                For Each oAttachment In oAttachmentSelection
                    oAttachments.Add(New LEAPAttachment(oAttachment))
                Next

                ' The parent of the attachment selection is wrapped in a new PelvaVik here only to
                ' read its sender and subject.
                ProcessSearchString(sSuggestedSearchString, New PelvaVik(oAttachmentSelection.Parent))

                'If the Count is set to 0 then set as failure
                If oAttachments.Count = 0 Then
                    MsgBox("No Emails with Attachments have been selected", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, AutomationSettings.ApplicationName)
                    Exit Function
                End If

                'If we've got this far then set Success
                CreateAttachmentCollection = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try

        End Function

        ''' <summary>
        ''' On Error Resume Next makes each failing read skip silently, so a missing sender or
        ''' subject only leaves the string shorter. Each part is added with a leading space, giving
        ''' for example " sender subject".
        ''' </summary>
        Private Sub ProcessSearchString(ByRef sSuggestedSearchString As String, ByRef oPelvaVik As PelvaVik)
            On Error Resume Next

            If (My.SuggestedSearchSettings.Enabled = True) Then
                sSuggestedSearchString += " " & oPelvaVik.SafeMailItem.SenderName

                If My.SuggestedSearchSettings.IncludeSubject = True Then
                    sSuggestedSearchString += " " & oPelvaVik.MailItem.Subject
                End If
            End If

        End Sub

        ''' <summary>
        ''' Returns True for a message with an empty EntryID that is marked Sent while
        ''' OpenedEmailGUID is Guid.Empty. An object lacking those members raises
        ''' MissingMemberException under late binding, and is also treated as external. Nothing, and
        ''' other errors after they are shown, give False.
        ''' </summary>
        Public Function IsExternalMessage(oMailItem As Object) As Boolean
            IsExternalMessage = False

            Try
                If IsNothing(oMailItem) Then Exit Function

                'Determine is the message is an "External Message": ie one not opened by LEAP
                If (oMailItem.EntryID = String.Empty) = True AndAlso oMailItem.Sent = True AndAlso
                    OpenedEmailGUID = Guid.Empty Then

                    Return True
                End If

            Catch ex As MissingMemberException
                _logger.Error(ex)
                Return True
            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            End Try

        End Function
        ''' <summary>
        ''' When LEAP closes a draft it is only looked up in the Drafts folder after the file is closed.
        ''' Therefore this method waits for 2 seconds (to allow the file to close) before looking it up and releasing it.
        ''' Note: We need to duplicate code to check the email GUID here because the code beneath is called, by LEAP 
        '''       after the email is closed. Due to LEAP firing off the close after a defined time, the next LEAP
        '''       event can occur after the email is closed causing it to fail to be identified in the Try/Catch.
        '''       For now we add a super primitive sleep (2 seconds) to deal with the problem
        ''' </summary>
        ''' <param name="oDocumentGUID"></param>
        Public Sub MoveDraftAfterClose(oDocumentGUID As Guid)
            Dim oResult As Object = Nothing

            Try
                System.Threading.Thread.Sleep(2000)
                'Look through the list of LEAP docs in the Draft Folder and check each LEAP Guid

                For Each oMailItem In Outlook.OutlookDrafts.Items

                    'Check if this is the correct Document
                    Dim oPelvaVik As PelvaVik = New PelvaVik(oMailItem)

                    ' Each draft gets a PelvaVik wrapper only to read its GUID. Only the first
                    ' match is kept.
                    If oPelvaVik.DocumentGUID.ToString = oDocumentGUID.ToString Then
                        ' The matched draft is passed to FinalRelease in Finally and is not
                        ' otherwise changed by this method.
                        oResult = oMailItem
                        Exit For
                    End If

                Next

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                'Release the object Dereference this object from Outlook Library
                If Not IsNothing(oResult) Then
                    ElriZa.Services.Utils.ComObjects.FinalRelease(oResult)
                End If

                oResult = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' When the billable lookup throws, the label for False is returned instead.
        ''' </summary>
        Public Function GetBillableLabel(oMailItem As Object, resourceManager As Resources.ResourceManager) As String
            Try
                Return LabelUtils.GetBillableTextFromResourceFile(IsBillable(oMailItem), HostApplicationTypes.MicrosoftOutlook, resourceManager)
            Catch ex As Exception
                _logger.Error(ex)
                Return LabelUtils.GetBillableTextFromResourceFile(False, HostApplicationTypes.MicrosoftOutlook, resourceManager)
            End Try
        End Function
#End Region

#Region "Rename and Assign Email"
        ''' <summary>
        ''' Checks an explorer selection before assignment. Returns False when the current folder is
        ''' the Inbox's parent, when no selected item is a mail item, or on an exception.
        ''' </summary>
        Public Function ValidateAssignEmail(oExplorer As Object) As Boolean
            ValidateAssignEmail = False
            Dim oPelvaViks As New List(Of PelvaVik)
            Dim sArguements As String = String.Empty
            Dim sSuggestedSearchString As String = String.Empty

            Dim oSaveErrors As New List(Of Guid) 'Catch the errors and based on that we show the error message for the assignment


            Dim bIsMoveEnabled As Boolean = My.OutlookSettings.MoveAssignedEmail 'In case the DB call failed
            Try

                ' Prevent assigning to emails in the inbox. This is also IMO to avoid LEAP servers getting overwhelmed. 
                If oExplorer.CurrentFolder.EntryId = Outlook.OutlookInbox.Parent.EntryId Then
                    ' The test above compares against the Inbox's Parent folder, not the Inbox
                    ' itself. Only a current folder equal to that parent is refused.
                    MsgBox(String.Format("Outlook does not allow emails from this folder to be assigned to {0}.", AutomationSettings.ApplicationName), vbOKOnly + vbExclamation, AutomationSettings.ApplicationName)
                    Exit Function
                End If

                'Check if all the items are in the same folder
                Dim sSelectionParentFolderEntryID As String = OutlookMiscellaneous.GetParentFolderEntryID(oExplorer.CurrentFolder)
                ' MoveAssignedEmail is switched off when GetParentFolderEntryID gives different
                ' results for the current folder and the mailbox root. It is restored before return;
                ' AssignEmailToMatter applies the same check itself.
                If sSelectionParentFolderEntryID <> OutlookMiscellaneous.GetParentFolderEntryID(Outlook.OutlookInbox.Parent) Then
                    'Turn it off
                    My.OutlookSettings.MoveAssignedEmail = False
                End If

                ' Non-mail items are skipped silently here, whereas AssignEmailToMatter lists them
                ' in a message.
                For Each oItem In oExplorer.Selection
                    If oItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                        Dim oPelvaVik As New PelvaVik(oItem)
                        If My.SuggestedSearchSettings.Enabled = True Then
                            sSuggestedSearchString += " " & oPelvaVik.SafeMailItem.SenderName
                            If My.SuggestedSearchSettings.IncludeSubject = True Then
                                sSuggestedSearchString += " " & oItem.Subject
                            End If
                        End If
                        oPelvaViks.Add(oPelvaVik)
                        oPelvaVik = Nothing
                    End If
                Next

                If oPelvaViks.Count = 0 Then
                    MsgBox("No Emails have been selected", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, AutomationSettings.ApplicationName)
                    Exit Function
                End If

                ValidateAssignEmail = True

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                My.OutlookSettings.MoveAssignedEmail = bIsMoveEnabled
            End Try

        End Function

        ''' <summary>
        ''' Returns the subject only when exactly one mail item is selected and its mailbox type is
        ''' Received or Sent. Otherwise it returns Nothing.
        ''' </summary>
        Public Function GetRenameText(oExplorer As Object) As String
            GetRenameText = Nothing
            Dim oPelvaViks As New List(Of PelvaVik)
            'Loop through the selected emails, checking if they are completely LEAP emails
            For Each oItem In oExplorer.Selection
                If oItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                    Dim oPelvaVik As New PelvaVik(oItem)
                    oPelvaViks.Add(oPelvaVik)
                End If
            Next

            If oPelvaViks.Count = 1 Then
                Dim pelvaVik = oPelvaViks(0)
                If pelvaVik.MailBoxType = PelvaVik.LEAPMailboxType.Received OrElse pelvaVik.MailBoxType = PelvaVik.LEAPMailboxType.Sent Then
                    Return pelvaVik.MailItem.Subject
                End If
            End If
        End Function

        ''' <summary>
        ''' Concatenates the per-item strings from GetSuggestedSearchString. An empty selection
        ''' returns Nothing.
        ''' </summary>
        Public Function GetSuggestedMatterSearchText(oExplorer As Object) As String
            GetSuggestedMatterSearchText = Nothing
            For Each oItem In oExplorer.Selection
                GetSuggestedMatterSearchText = GetSuggestedMatterSearchText + GetSuggestedSearchString(oItem)
            Next
            Return GetSuggestedMatterSearchText
        End Function

        ''' <summary>
        ''' Has no declared return type, so it returns Object. It gives Nothing for non-mail items,
        ''' when suggested search is disabled, or on error. Otherwise it returns " sender", or "
        ''' sender subject" when the subject is included.
        ''' </summary>
        Public Function GetSuggestedSearchString(oItem As Object)
            Dim sSuggestedSearchString As String = Nothing
            Try
                If oItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                    Dim oPelvaVik As New PelvaVik(oItem)
                    If My.SuggestedSearchSettings.Enabled = True Then
                        sSuggestedSearchString += " " & oPelvaVik.SafeMailItem.SenderName
                        If My.SuggestedSearchSettings.IncludeSubject = True Then
                            sSuggestedSearchString += " " & oItem.Subject
                        End If
                    End If
                    oPelvaVik = Nothing
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
            Return sSuggestedSearchString
        End Function

        ''' <summary>
        ''' Returns a new list holding only the mail items from the selection. The list is empty
        ''' when none are mail.
        ''' </summary>
        Public Function GetSelectedEmails(oExplorer As Object) As Collections.Generic.IList(Of Microsoft.Office.Interop.Outlook.MailItem)
            Dim oMailItem As List(Of Microsoft.Office.Interop.Outlook.MailItem) = New List(Of Microsoft.Office.Interop.Outlook.MailItem)
            For Each oItem In oExplorer.Selection
                If oItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                    oMailItem.Add(oItem)
                End If
            Next
            Return oMailItem
        End Function

        ''' <summary>
        ''' Applies a new name only when exactly one Sent or Received mail item is selected. A name
        ''' that differs from the subject sets Name and IsRenamed and updates the explorer's
        ''' non-PelvaVik details. A name equal to the subject clears IsRenamed and leaves Name
        ''' unchanged.
        ''' </summary>
        Public Sub RenameEmail(oExplorer As Object, newName As String)
            Dim oPelvaViks As New List(Of PelvaVik)
            'Loop through the selected emails, checking if they are completely LEAP emails
            For Each oItem In oExplorer.Selection
                If oItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                    Dim oPelvaVik As New PelvaVik(oItem)
                    oPelvaViks.Add(oPelvaVik)
                End If
            Next

            If oPelvaViks IsNot Nothing AndAlso oPelvaViks.Count = 1 Then
                Dim pelvaVik = oPelvaViks(0)
                If (pelvaVik.MailBoxType = PelvaVik.LEAPMailboxType.Sent OrElse pelvaVik.MailBoxType = PelvaVik.LEAPMailboxType.Received) Then
                    If (newName <> pelvaVik.MailItem.Subject) Then
                        pelvaVik.Name = newName
                        pelvaVik.IsRenamed = True
                        RenameSelectedNonPelvaVik(pelvaVik.MailItem.EntryId, newName)
                    Else
                        ' Renamed back to original name case.
                        pelvaVik.IsRenamed = False
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Updates the cached selected-item name only when that entry exists and its EntryId
        ''' matches. Errors are logged at debug level only.
        ''' </summary>
        Public Sub RenameSelectedNonPelvaVik(entryId As String, newName As String)
            Try
                If SelectedNonPelvaVikMatterDetails IsNot Nothing AndAlso SelectedNonPelvaVikMatterDetails.EntryId = entryId Then
                    SelectedNonPelvaVikMatterDetails.Name = newName
                End If
            Catch ex As Exception
                _logger.Debug(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Assigns every selected mail item to the given matter. Each email gets the billable flag,
        ''' its recorded open time and attachment exclusions. Non-mail items are named together in
        ''' one message. Each email is then marked OutlookSavedToMatter and given its matter
        ''' details. MoveAssignedEmail is forced off when GetParentFolderEntryID differs between the
        ''' current folder and the Inbox's parent.
        ''' </summary>
        Public Sub AssignEmailToMatter(oExplorer As Object, matterId As Guid, fileNumber As String, folderId As String, excludedEmailAttachments As Dictionary(Of String, List(Of Integer)), isBillable As Boolean)
            Dim oPelvaViks As New List(Of PelvaVik)
            Dim oErrors As New List(Of String)
            Dim oSaveErrors As New List(Of Guid) 'Catch the errors and based on that we show the error message for the assignment
            Dim bIsMoveEnabled As Boolean = My.OutlookSettings.MoveAssignedEmail 'Store the current value of this

            Try
                If OutlookMiscellaneous.GetParentFolderEntryID(oExplorer.CurrentFolder) <> OutlookMiscellaneous.GetParentFolderEntryID(Outlook.OutlookInbox.Parent) Then
                    My.OutlookSettings.MoveAssignedEmail = False
                End If

                'Loop through the selected emails, checking if they are completely LEAP emails
                For Each oItem In oExplorer.Selection
                    If oItem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                        Dim oPelvaVik As New PelvaVik(oItem)
                        oPelvaVik.IsBillable = isBillable
                        Dim dateOpend As DateTimeOffset
                        If (SelectedMailItemsDateOpened.TryGetValue(oItem.EntryID, dateOpend)) Then
                            oPelvaVik.DateOpened = dateOpend
                        End If
                        ' Attachment references are created before UpdateAttachments reads
                        ' LEAPAttachments to apply the exclusions.
                        oPelvaVik.CreateAttachmentReferences()
                        oPelvaViks.Add(oPelvaVik)

                        'Exclude the exclude Email attachments
                        UpdateAttachments(oPelvaVik.OutlookGuid, oPelvaVik.LEAPAttachments, excludedEmailAttachments)

                        ' Uses the possibly forced-off MoveAssignedEmail value. The change handler
                        ' is hooked only when neither MoveAssignedEmail nor CloseAssignedEmail is
                        ' on.
                        If My.OutlookSettings.MoveAssignedEmail = False And My.OutlookSettings.CloseAssignedEmail = False Then
                            AddHandler oPelvaVik.MatterDetailsChanged, AddressOf RefreshEmailUI
                        End If

                        oPelvaVik = Nothing
                    Else
                        oErrors.Add(String.Format("""{0}""", oItem.Subject))
                    End If
                Next

                If oErrors.Count > 0 Then
                    ' Example: two non-mail items give "2 selected items were not an email ...",
                    ' and one gives "1 selected item was not an email ...". The quoted subjects
                    ' follow, one per line.
                    MsgBox(String.Format("{0} selected item{1} not an email and will not be added to the matter:{2}{3}", oErrors.Count, If(oErrors.Count > 1, "s were", " was"), Environment.NewLine, String.Join(Environment.NewLine, oErrors)), MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, AutomationSettings.ApplicationName)
                End If
                'Next send XML to assign to response form
                For Each oEmail In oPelvaViks
                    ' Evaluated for each email but depends only on the explorer. It is True when
                    ' an inline response is open and exactly one email is being assigned, and
                    ' drafts send save-draft XML only in that case. And evaluates both operands.
                    Dim triggerUpdateView = (oExplorer.ActiveInlineResponse IsNot Nothing) And oPelvaViks.Count = 1
                    oEmail.CallBack = Nothing

                    oEmail.OutlookSavedToMatter = True
                    _logger.Info($"AssignEmailToMatter from Explorer : Email {GetEmailName(oEmail)}is being assigned to matter {fileNumber}- {matterId} due to user {Staff.Staff.StaffGUID}")
                    oEmail.SetActualMatterBasedDetail(fileNumber, matterId, folderId, triggerUpdateView, True)

                    If oEmail.SendType = "Draft" Then
                        If triggerUpdateView Then
                            SendLEAPSaveDraftXML(oEmail, False, Nothing, False, False)
                        End If
                    End If
                Next

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                'Clear the Collection
                For i As Integer = oPelvaViks.Count - 1 To 0 Step -1
                    ' Empties the list from the end so the indexes stay valid while items are
                    ' removed.
                    oPelvaViks.Remove(oPelvaViks(i))
                Next

                oPelvaViks = Nothing
                ' Restores the value captured on entry.
                My.OutlookSettings.MoveAssignedEmail = bIsMoveEnabled ' Restore the stored value
            End Try
        End Sub

        ''' <summary>
        ''' Marks an attachment SaveToMatter False when its Outlook attachment Index appears in the
        ''' list stored under emailId. Example: an entry mapping the email's id to {2} excludes only
        ''' the attachment whose Index is 2. A null dictionary or a missing key leaves every
        ''' attachment as it is.
        ''' </summary>
        Private Sub UpdateAttachments(emailId As String, attachments As List(Of LEAPAttachment), exludedEmailAttachments As Dictionary(Of String, List(Of Integer)))
            If Not IsNothing(exludedEmailAttachments) AndAlso exludedEmailAttachments.ContainsKey(emailId) Then
                Dim excludeAttachmentIndexes = exludedEmailAttachments(emailId)
                For Each attachment In attachments
                    If excludeAttachmentIndexes.Contains(attachment.ActualAttachment.Index) Then
                        attachment.SaveToMatter = False
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Assigns the current Document to the passed Matter
        ''' </summary>
        ''' <param name="oMailItem">The mail item to assign</param>
        ''' <param name="iEvent">The email event that triggered the assignment</param>
        ''' <remarks></remarks>
        Public Sub AssignToMatter(oMailItem As Object, iEvent As EmailEvents, matterId As Guid, matterFileNumber As String, selectedFolderId As String, assignWithTime As Boolean, isBillable As Boolean, newDocumentName As String)
            Dim oPelvaVik As PelvaVik = Nothing

            Try

                'If the email has not been found then add and then quit the routine
                If GetItemFromCollection(oMailItem, oPelvaVik) = LEAPFunctionResult.Failure Then
                    ' Same rule as EmailEvent: only the two assignment-launch events register an
                    ' untracked item; any other event ends at CleanExit.
                    If iEvent = EmailEvents.LaunchInspectorEmailAssignment OrElse iEvent = EmailEvents.LaunchInspectorEmailAssignmentWithTime Then
                        Outlook.NewInspector(oMailItem)
                        GetItemFromCollection(oMailItem, oPelvaVik)
                    Else
                        GoTo CleanExit
                    End If
                End If


                'Check the inView Mode of the signature
                If oPelvaVik.InViewMode = True Then

                    ' Same blocked list as EmailEvent, but no cancel flag is set, because this
                    ' method has no cancel parameter.
                    If iEvent = EmailEvents.InsertField Or iEvent = EmailEvents.LaunchInspectorContactDialog Or _
                       iEvent = EmailEvents.LaunchInspectorEmailAssignment Or iEvent = EmailEvents.SaveAndCloseDraft Or _
                       iEvent = EmailEvents.SaveNewTimeEntry Or iEvent = EmailEvents.SendWithTimeEntry Or iEvent = EmailEvents.Send Or _
                       iEvent = EmailEvents.UpdateEmail Then

                        MsgBox("Email Functionality cannot be used when the email is in view mode.", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, _
                               AutomationSettings.ApplicationName)
                        GoTo CleanExit
                    End If
                End If

                ' A non-empty name marks the email renamed before assignment, and an empty name
                ' keeps the current one. IsBillable is set next, so both are in place when
                ' AssignToMatter runs.
                If newDocumentName <> "" Then
                    oPelvaVik.IsRenamed = True
                    oPelvaVik.Name = newDocumentName
                End If

                oPelvaVik.IsBillable = isBillable
                'Assign the Matter
                oPelvaVik.AssignToMatter(matterId, matterFileNumber, selectedFolderId, assignWithTime)
            Catch ex As Exception
                _logger.Error(ex)
                ' Unlike EmailEvent, only the moved-or-deleted message is suppressed here.
                ' Unsupported-operation errors are shown.
                If Not ex.Message.Contains("moved or deleted") Then
                    Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
                End If

            End Try
CleanExit:
            'Release the object
            oPelvaVik = Nothing
        End Sub

        ''' <summary>
        ''' Reads the first selected explorer item (Selection is indexed from 1) and returns the
        ''' matter file number cached for its EntryID. Returns an empty string when nothing is
        ''' selected, the item is not a mail item, no cache entry exists, or an error occurs.
        ''' </summary>
        Public Function GetSelectedExplorerItemLabel() As String
            Try
                If Outlook.OutlookApplication?.ActiveExplorer?.Selection IsNot Nothing AndAlso
                    Outlook.OutlookApplication.ActiveExplorer.Selection.Count > 0 Then
                    Dim oItem = Outlook.OutlookApplication.ActiveExplorer.Selection(1)
                    If oItem IsNot Nothing AndAlso TypeOf oItem Is Microsoft.Office.Interop.Outlook.MailItem Then
                        Dim selectedEmail As PelvaVikInfo = GetSelectedEmail(SelectedPelvaVikFromExplorerMatterDetails, oItem.EntryID, Nothing)
                        If selectedEmail IsNot Nothing Then
                            Return selectedEmail.MatterFileNumber
                        End If
                    End If
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
            Return String.Empty
        End Function

        ''' <summary>
        ''' Uses the same lookup as GetSelectedExplorerItemLabel, but the cached entry counts only
        ''' when its FirmGuid equals the current firm's. Every other case returns False.
        ''' </summary>
        Public Function IsExplorerSelectedItemMatterBased() As Boolean
            Try
                If Outlook.OutlookApplication?.ActiveExplorer?.Selection IsNot Nothing AndAlso
                    Outlook.OutlookApplication.ActiveExplorer.Selection.count > 0 Then
                    Dim oItem = Outlook.OutlookApplication.ActiveExplorer.Selection(1)
                    If TypeOf oItem Is Microsoft.Office.Interop.Outlook.MailItem Then
                        Dim selectedEmail As PelvaVikInfo = GetSelectedEmail(SelectedPelvaVikFromExplorerMatterDetails, oItem.EntryID, Nothing)
                        If selectedEmail IsNot Nothing AndAlso selectedEmail.FirmGuid = AutomationSettings.FirmGUID Then
                            Return selectedEmail.IsMatterBased
                        End If
                    End If
                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns to the Current Matter from the Email Item
        ''' </summary>
        ''' <param name="oCurrentItem">Current Email Item</param>
        ''' <remarks>Unused for V4</remarks>
        Public Sub GotoMatter(oCurrentItem As Object)
            Dim oPelvaVik As PelvaVik = Nothing

            Try
                ' OpenMatter runs only for a tracked email. Untracked items do nothing.
                If GetItemFromCollection(oCurrentItem, oPelvaVik) = LEAPFunctionResult.Success Then oPelvaVik.OpenMatter()

            Catch ex As Exception
                _logger.Error(ex)
                Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName)
            Finally
                'Release the object
                oPelvaVik = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Finds the saved document XML for the record id and resolves its OutlookGUID element
        ''' through GetItemFromId. When DocumentXML returns Nothing, the function ends without a
        ''' Return and yields Nothing. The null-conditional reads pass Nothing to GetItemFromId when
        ''' the XML or the element is missing.
        ''' </summary>
        Public Function GetEmailByRecordId(sRecordId As String) As Microsoft.Office.Interop.Outlook.MailItem
            'Load the XML for the Email
            Dim oEmailXMLFile As IO.FileInfo = My.FilePaths.DocumentXML(sRecordId)

            'Check that the file was found
            If Not oEmailXMLFile Is Nothing Then
                Dim oDocument As XElement = Nothing

                'Load the Document XML into an object and pass that through
                BrilaTro.Tools.XML.LoadXMLFile(oDocument, oEmailXMLFile.FullName, False, 5, True)

                Return GetItemFromId(oDocument?.Element("OutlookGUID")?.Value, True)
            End If
        End Function

        ''' <summary>
        ''' Uses the default label unless the email is matter-based, in which case it shows the
        ''' number format label followed by the file number. Example: a format label of "Matter:"
        ''' and file number "00123" give "Matter: 00123".
        ''' </summary>
        Public Function GetAssignToMatterButtonLabel(resourceSet As System.Resources.ResourceSet, defaultResourceSet As System.Resources.ResourceSet, isMatterBased As Boolean, matterFileNumber As String) As String
            Dim label = Modules.Misc.LanguageUtils.GetResourceString("DefaultSaveToMatter_Label", resourceSet, defaultResourceSet)

            If isMatterBased Then
                label = GenerateMatterNumberLabel(matterFileNumber, resourceSet, defaultResourceSet)
            End If

            Return label
        End Function

        Private Function GenerateMatterNumberLabel(matterFilenumber As String, resourceSet As System.Resources.ResourceSet, defaultResourceSet As System.Resources.ResourceSet) As String
            Dim matterNumberFormat = Modules.Misc.LanguageUtils.GetResourceString("MatterNumberFormat_Label", resourceSet, defaultResourceSet)
            Return String.Format("{0} {1}", matterNumberFormat, matterFilenumber)
        End Function

        ''' <summary>
        ''' Determines whether a mailItem.Categories is out of sync with an RDO message categories.
        ''' This is required as outlook does not always update a MailItem.Categories property in a timely fashion.
        ''' </summary>
        ''' <param name="mailItem">The outlook MailItem to check</param>
        ''' <returns>Returns true if categories are out of sync</returns>
        Public Function IsMailItemCategoriesOutOfSync(mailItem As Microsoft.Office.Interop.Outlook.MailItem) As Boolean
            ' Returns True when the RDO message's category text differs from MailItem.Categories.
            ' It returns False when they match, when EntryID is Nothing, or when the message is
            ' not found. String.Compare orders Nothing before an empty string, so Nothing on one
            ' side and "" on the other count as different.
            Dim categoriesInSync As Boolean = False
            If Not mailItem.EntryID Is Nothing Then
                Dim rdoMsg = RDOSession.GetMessageFromId(mailItem.EntryID)
                If rdoMsg IsNot Nothing Then
                    categoriesInSync = String.Compare(CType(rdoMsg.Categories, String), mailItem.Categories) <> 0
                End If
            End If
            Return categoriesInSync
        End Function

#End Region

    End Module

End Namespace
