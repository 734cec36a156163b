' Builds XML records about Outlook mail items and tasks and writes them to files or returns them.
' SendPelvaVikXML first checks that this instance and Outlook profile own the item, saves the
' message and its attachments into a new unique folder, then builds a LEAP_Outlook_E_mail_Data
' element, appends optional parts and time-recording details, and saves XML.xml in the same
' folder. SendPelvaVikRemoveXML writes a shorter removal record to its own new folder. The two
' CreateDocument senders write to one automation output path, and CreateLEAPTaskInfoXML only
' returns its element. The module shares a logger and reads SelectedInlineItemDetails, which
' SendPelvaVikXML clears once it has used it.
Imports ElriZa.Content.Interop.OfficeApplications.Outlook
Imports ElriZa.Content.Utils
Imports ElriZa.LeapEventsService.Contracts
Imports ElriZa.Content.Interop
Imports ElriZa.LeapEventsService.Models
Imports ElriZa.Robin
Imports BrilaTro.Domain.XmlModels.LEAP_Outlook_E_mail_Data
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.Tools
Imports BrilaTro.Tools.XML

Namespace OfficeApplications.Outlook
    Partial Friend Module OutlookLeapMarkup

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("OutlookLeapMarkup")

        ''' <summary>
        ''' Decides the NewEmail flag. When a CallBack element is present, the item counts as new
        ''' only if the callback's Origin is "FO New Outlook" or its Source is "Mailing Email"; a
        ''' missing element gives Nothing, which matches neither. Without a callback, the item is
        ''' new if NewEmailFlag is set or no previous matter is recorded. An exception is logged and
        ''' the result is False.
        ''' </summary>
        Private Function IsNewPelvaVik(oPelvaVik As PelvaVik) As Boolean
            ' while this should never happen, we can add extra checks to make sure it doesn't
            Try
                If Not IsNothing(oPelvaVik.CallBack) Then
                    ' if the callback is from the CreateFollowUpEmail form, it is a new leap email since the one selected will not be created via the LEAP_Data task (unless a precedent is selected then it won't be new) 
                    If (oPelvaVik.CallBack.Elements("Origin").Value = "FO New Outlook" Or oPelvaVik.CallBack.Elements("Source").Value = "Mailing Email") Then
                        Return True
                    End If
                Else
                    ' Or evaluates both sides, so PreviousMatterGUID is read even when
                    ' NewEmailFlag is already True.
                    Return oPelvaVik.NewEmailFlag Or oPelvaVik.PreviousMatterGUID = Guid.Empty
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
            ' Reached when a callback is present but matches neither value, or after an exception.
            Return False
        End Function

        ''' <summary>
        ''' Writes the save-email record for one item. oPreviousMatterGUID is compared with the
        ''' item's current MatterGUID to decide whether Billable and FormerDetail are written.
        ''' Passing recordAutotime as False leaves out both Billable and all activity timing.
        ''' Failures are logged and shown to the user, not thrown, so the caller gets no signal.
        ''' </summary>
        Public Sub SendPelvaVikXML(ByVal oPelvaVik As PelvaVik, ByVal oSendType As PelvaVik.EmailSendType, ByVal oPreviousMatterGUID As Guid, Optional recordAutotime As Boolean = True)
            Dim attachmentInfo As New Dictionary(Of String, String)
            Dim actionDate As Date
            Dim XMLInfo As XElement = Nothing
            Dim actionDescription As String = "Unknown"
            Dim sentOrReceived As String = "Unknown"
            Dim oDir As System.IO.DirectoryInfo = Nothing
            Dim emailSubject As String = String.Empty
            ' Computed before the Try, so any exception it meets is handled inside IsNewPelvaVik
            ' itself.
            Dim isNewEmail As Boolean = IsNewPelvaVik(oPelvaVik)
            Try
                ' Only the instance that owns the item writes the record, unless the item is
                ' card-based. And does not short-circuit, so both conditions are always evaluated.
                If Not oPelvaVik.OwnerUserInstanceGUID = My.UserInformation.UserInformation.InstanceGUID And Not oPelvaVik.IsCardBased Then
                    _logger.Debug($"This instance ({My.UserInformation.UserInformation.InstanceGUID}) will not send a message for this instance ({oPelvaVik.OwnerUserInstanceGUID})")
                    Return
                End If

                Dim currentOutlookProfile As String = OutlookApplication.Session.CurrentProfileName
                ' A profile mismatch ends the call quietly with only a debug log and nothing
                ' written.
                If Not oPelvaVik.OutlookProfile = currentOutlookProfile Then
                    _logger.Debug($"This profile ({currentOutlookProfile}) will not send a message for this profile ({oPelvaVik.OutlookProfile})")
                    Return
                End If

                If oPelvaVik.IsMailing Then
                    ' Mailings and ordinary emails use different base folders. Each call gets its
                    ' own unique folder, so the MSG.MSG and XML.xml written later sit together.
                    oDir = My.DirectoryPaths.DirectoryPaths.DetermineUniqueFolderIndex(My.DirectoryPaths.DirectoryPaths.Mailings)
                Else
                    oDir = My.DirectoryPaths.DirectoryPaths.DetermineUniqueFolderIndex(My.DirectoryPaths.DirectoryPaths.EmailProfile)
                End If

                ' This call fills attachmentInfo with the saved file name as the key and the
                ' display name as the value. Any result other than Success ends the call before
                ' any XML is built.
                If oPelvaVik.SaveMessageAndAttachments(oDir, attachmentInfo, New IO.FileInfo(CombinePath(oDir.FullName, "MSG.MSG")), Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSG, True) <> LEAPFunctionResult.Success Then Return
                ' Send types other than Sent and Received keep "Unknown" for both Status and
                ' Sent_or_Received.
                Select Case oSendType
                    Case PelvaVik.EmailSendType.Sent
                        sentOrReceived = "Sent"
                        actionDescription = "Sent Successfully"
                    Case PelvaVik.EmailSendType.Received
                        sentOrReceived = "Received"
                        actionDescription = "Received"
                End Select
                Dim recipientsInfo As New OutlookRecipientsInfo(oPelvaVik)
                ' VB DateDiff in hours truncates the whole span. For example, received at 09:10
                ' and now 10:05 gives 0, so the cache is kept, while 08:50 to 10:05 gives 1 and
                ' clears it. The ToUniversalTime calls below then use freshly loaded zone data.
                If DateDiff(DateInterval.Hour, oPelvaVik.MailItem.ReceivedTime, DateTime.Now) <> 0 Then TimeZoneInfo.ClearCachedData()
                ' The SetCurrentDateToEmails setting picks the time the record is written over the
                ' mail's received time.
                If My.OutlookSettings.SetCurrentDateToEmails = False Then
                    actionDate = oPelvaVik.MailItem.ReceivedTime
                Else
                    actionDate = DateTime.Now
                End If

                ' A renamed item is recorded under its Name instead of the mail subject.
                If oPelvaVik.IsRenamed = False Then
                    emailSubject = oPelvaVik.MailItem.Subject
                Else
                    emailSubject = oPelvaVik.Name
                End If

                Dim actionType As AutoTimeActionType = GetActionType(oSendType)
                Dim originDocumentId As String = ""

                ' An empty origin GUID leaves OriginDocumentGuid as an empty element instead of
                ' writing the all-zero GUID.
                If oPelvaVik.OriginDocumentGUID <> Guid.Empty Then
                    originDocumentId = oPelvaVik.OriginDocumentGUID.ToString
                End If

                Dim entryId As String = oPelvaVik.MailItem.EntryID

                ' Dates use the "u" universal sortable pattern, yyyy-MM-dd HH:mm:ssZ, after
                ' conversion to UTC. ActionType holds the enum's integer value.
                Dim oElementEmailInfo As XElement = <LEAP_Outlook_E_mail_Data>
                                                        <Action><%= ReturnEnumDescription(ElriZaActions.SaveEmail) %></Action>
                                                        <PID><%= My.AutomationSettings.HostApplication.Process.Id %></PID>
                                                        <E_Mail_Outlook_GUID><%= entryId %></E_Mail_Outlook_GUID>
                                                        <Status><%= actionDescription %></Status>
                                                        <Subject><%= emailSubject %></Subject>
                                                        <Date><%= actionDate.ToUniversalTime.ToString("u") %></Date>
                                                        <Matter_File_Number><%= oPelvaVik.MatterFileNumber %></Matter_File_Number>
                                                        <Code_Document><%= oPelvaVik.DocumentGUID.ToString %></Code_Document>
                                                        <OriginDocumentGuid><%= originDocumentId %></OriginDocumentGuid>
                                                        <ConversationId><%= GetConversationId(oPelvaVik) %></ConversationId>
                                                        <InternetMessageId><%= oPelvaVik.InternetMessageId %></InternetMessageId>
                                                        <ParentInternetMessageId><%= oPelvaVik.ParentInternetMessageId %></ParentInternetMessageId>
                                                        <E_Mail_Address_To><%= recipientsInfo.ToEmails %></E_Mail_Address_To>
                                                        <E_Mail_Address_To_Name><%= recipientsInfo.ToNames %></E_Mail_Address_To_Name>
                                                        <E_Mail_Address_CC><%= recipientsInfo.CCEmails %></E_Mail_Address_CC>
                                                        <E_Mail_Address_CC_Name><%= recipientsInfo.CCNames %></E_Mail_Address_CC_Name>
                                                        <E_Mail_Address_Sender><%= recipientsInfo.SenderEmail %></E_Mail_Address_Sender>
                                                        <E_Mail_Address_Sender_Name><%= recipientsInfo.SenderName %></E_Mail_Address_Sender_Name>
                                                        <Sent_or_Received><%= sentOrReceived %></Sent_or_Received>
                                                        <NewEmail><%= isNewEmail %></NewEmail>
                                                        <ActionType><%= CInt(actionType) %></ActionType>
                                                    </LEAP_Outlook_E_mail_Data>

                ' The XElement copy constructor makes a deep copy of the literal, and all later
                ' Add calls go to that copy.
                XMLInfo = New XElement(oElementEmailInfo)
                If oPelvaVik.EmailDateTime.HasValue Then XMLInfo.Add(<EmailDateTime><%= oPelvaVik.EmailDateTime.Value.ToUniversalTime.ToString("u") %></EmailDateTime>)
                ' only add the billable value for new email messages
                If recordAutotime AndAlso [Public].PublicInformation.AutoTimeEnabled AndAlso oPreviousMatterGUID <> oPelvaVik.MatterGUID Then
                    ' Reached only when time recording is wanted and enabled and the matter
                    ' differs from oPreviousMatterGUID. An empty previous GUID differs from any
                    ' filed matter, so a first filing passes. An unchanged matter gets no Billable
                    ' element.
                    XMLInfo.Add(<Billable><%= oPelvaVik.IsBillable.ToString %></Billable>)
                End If

                ' A Guid compared with Nothing compares with Guid.Empty, so both tests leave out
                ' MatterId only for the empty GUID.
                If oPelvaVik.MatterGUID <> Nothing AndAlso oPelvaVik.MatterGUID <> Guid.Empty Then XMLInfo.Add(<MatterId><%= oPelvaVik.MatterGUID.ToString %></MatterId>)

                If Not String.IsNullOrEmpty(oPelvaVik.FolderId) Then
                    XMLInfo.Add(<FolderId><%= oPelvaVik.FolderId %></FolderId>)
                End If

                ' AutoRoutedEmail is written only when True; its absence means False.
                If oPelvaVik.AutoRoutedEmail Then XMLInfo.Add(<AutoRoutedEmail>True</AutoRoutedEmail>)

                ' FormerDetail records the matter the email is leaving. It is skipped when no
                ' previous matter exists or the matter did not change.
                If oPreviousMatterGUID <> Guid.Empty AndAlso oPreviousMatterGUID <> oPelvaVik.MatterGUID Then
                    XMLInfo.Add(<FormerDetail>
                                    <MatterId><%= oPreviousMatterGUID.ToString %></MatterId>
                                </FormerDetail>)
                End If


                ' The container is added once and each attachment is added to it. Setting the
                ' content to "" makes the elements serialize with start and end tags instead of
                ' self-closing.
                If attachmentInfo.Count > 0 Then
                    XMLInfo.Add(<Attachments><%= "" %></Attachments>)
                    For Each info As KeyValuePair(Of String, String) In attachmentInfo
                        XMLInfo.Element("Attachments").Add(<Attachment Display_Name=<%= info.Value %> File_Name=<%= info.Key %>><%= "" %></Attachment>)
                    Next
                End If

                ' The callback element is nested whole inside the record, under its own element
                ' name.
                If Not IsNothing(oPelvaVik.CallBack) Then
                    XMLInfo.Add(oPelvaVik.CallBack)
                End If

                Dim dateOpened As DateTimeOffset? = Nothing
                Dim activeTimeFragments As List(Of ActiveTimeFragment)
                Dim elapsedTimeSpan As TimeSpan
                ' If the inline item selected for time entry belongs to the same parent message,
                ' its recording is stopped and its timing is used. The shared reference is then
                ' set to Nothing so later items cannot reuse it. Otherwise the item's own timer
                ' and fragments are used.
                If SelectedInlineItemDetails IsNot Nothing AndAlso SelectedInlineItemDetails.ParentInternetMessageId = oPelvaVik.ParentInternetMessageId Then
                    SelectedInlineItemDetails.StopRecordingTimeEntry()
                    dateOpened = SelectedInlineItemDetails.DateOpened
                    activeTimeFragments = SelectedInlineItemDetails.ActiveTimeFragments
                    elapsedTimeSpan = SelectedInlineItemDetails.TimeElapsed
                    SelectedInlineItemDetails = Nothing
                Else
                    dateOpened = oPelvaVik.DateOpened
                    activeTimeFragments = oPelvaVik.ActiveTimeFragments
                    elapsedTimeSpan = oPelvaVik.TimeEntry.Elapsed
                End If

                ' Auto-routed emails, and items with no open time, get no activity or fragment
                ' elements even when recordAutotime is True.
                If Not oPelvaVik.AutoRoutedEmail AndAlso dateOpened.HasValue Then
                    If recordAutotime Then
                        Dim [overrides] As AutoTimeOverrides = oPelvaVik.AdvancedActivityProperties
                        ' Without overrides, elapsed seconds come from GetElapsedSeconds and
                        ' fragments use offset 0. With overrides, their TimeElapsed is passed in
                        ' seconds to the activity and in milliseconds to the fragments, and their
                        ' staff id is added.
                        If [overrides] Is Nothing Then
                            Dim dateClosed As DateTime = Date.Now
                            Dim elapsedTime As Integer = GetElapsedSeconds(elapsedTimeSpan, oPelvaVik.ElapsedSeconds, dateOpened, dateClosed)
                            SetActivityXML(XMLInfo, dateOpened.Value.LocalDateTime, dateClosed, elapsedTime)
                            SetActiveTimeFragmentsXML(XMLInfo, dateOpened.Value.LocalDateTime, activeTimeFragments, 0)
                        Else
                            SetActivityXML(XMLInfo, dateOpened.Value.LocalDateTime, Date.Now, CInt([overrides].TimeElapsed.TotalSeconds))
                            SetActiveTimeFragmentsXML(XMLInfo, dateOpened.Value.LocalDateTime, activeTimeFragments, CInt([overrides].TimeElapsed.TotalMilliseconds))
                            XMLInfo.Add(<TimeRecordingStaffId><%= [overrides].TimeRecordingStaffId %></TimeRecordingStaffId>)
                        End If
                    End If
                End If
                ' Saved last, so an exception anywhere above leaves this folder without XML.xml.
                SaveXML(CombinePath(oDir.FullName, "XML.xml"), XMLInfo)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                ' Only clears local references; this has no effect outside the method.
                attachmentInfo = Nothing
                XMLInfo = Nothing
                oDir = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Elapsed seconds are chosen in order: the timer span if it is non-zero, then the stored
        ''' property, then the whole seconds between dateOpened and dateClosed. For example, a span
        ''' of 0, a property of 0, and an open time of 10:00:00 with a close of 10:02:30 give 150.
        ''' CInt rounds halves to even, so 12.5 seconds becomes 12 and 13.5 becomes 14.
        ''' </summary>
        Public Function GetElapsedSeconds(elapsedTime As TimeSpan, elapsedSecondsFromProperty As Integer, dateOpened As DateTimeOffset?, dateClosed As DateTime) As Integer
            Dim elapsedSeconds As Integer = CInt(If(elapsedTime.TotalSeconds = 0, elapsedSecondsFromProperty, elapsedTime.TotalSeconds))
            ' With no open time and both earlier sources at zero, the result stays 0.
            If elapsedSeconds = 0 AndAlso dateOpened.HasValue Then elapsedSeconds = CInt(DateDiff(DateInterval.Second, dateOpened.Value.LocalDateTime, dateClosed))
            Return elapsedSeconds
        End Function

        ''' <summary>
        ''' Writes a Remove_Email record for a mail item being unfiled. Its Date is the passed
        ''' received date in UTC, in the same "u" pattern. It gets its own unique folder under the
        ''' email profile base and no MSG is saved beside it. Errors are logged and shown, not
        ''' thrown.
        ''' </summary>
        Public Sub SendPelvaVikRemoveXML(ByVal oMatterGUID As Guid, ByVal oDocumentGUID As Guid, ByVal oMailItemEntryID As String, ByVal mailitemReceivedDate As Date)
            Dim oDir As IO.DirectoryInfo
            Dim XMLInfo As XElement = Nothing
            Try
                Dim oElementEmailInfo As XElement = <LEAP_Outlook_E_mail_Data>
                                                        <Action>Remove_Email</Action>
                                                        <E_Mail_Outlook_GUID><%= oMailItemEntryID %></E_Mail_Outlook_GUID>
                                                        <Date><%= mailitemReceivedDate.ToUniversalTime.ToString("u") %></Date>
                                                        <PID><%= My.AutomationSettings.HostApplication.Process.Id %></PID>
                                                        <Status>Removed</Status>
                                                        <MatterId><%= oMatterGUID.ToString %></MatterId>
                                                        <Code_Document><%= oDocumentGUID.ToString %></Code_Document>
                                                    </LEAP_Outlook_E_mail_Data>
                XMLInfo = New XElement(oElementEmailInfo)
                ' The folder is chosen only after the element is built, so an exception while
                ' building creates no folder lookup.
                oDir = My.DirectoryPaths.DirectoryPaths.DetermineUniqueFolderIndex(My.DirectoryPaths.DirectoryPaths.EmailProfile)

                SaveXML(CombinePath(oDir.FullName, "XML.xml"), XMLInfo)
            Catch ex As Exception
                _logger.Error(ex, Nothing)

                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally

            End Try
        End Sub

        ''' <summary>
        ''' Writes a CreateDocument request for a task to the single automation output file path.
        ''' Unlike the email senders, failures are rethrown wrapped in BrilaTroException for the
        ''' caller to handle.
        ''' </summary>
        Public Sub SendLEAPCreateDocumentXML(ByVal oTask As ITaskWithPrecedent)
            Try
                Dim XMLInfo As XElement

                XMLInfo = <LEAP_Data>
                              <PID><%= My.AutomationSettings.HostApplication.Process.Id %></PID>
                              <Action>CreateDocument</Action>
                              <MatterId><%= oTask.MatterGUID.ToString %></MatterId>
                          </LEAP_Data>

                XMLInfo = New XElement(XMLInfo)

                ' PrecedentId is left out entirely when it is empty, not written as an empty
                ' element.
                If Not String.IsNullOrEmpty(oTask.PrecedentId) Then
                    XMLInfo.Add(<PrecedentId><%= oTask.PrecedentId %></PrecedentId>)
                End If

                SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, XMLInfo)
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the same CreateDocument record as SendLEAPCreateDocumentXML, taking its matter
        ''' and precedent from a SuperDiaryAPITask. Failures are wrapped and rethrown in the same
        ''' way.
        ''' </summary>
        Public Sub SendLEAPCreateSDDocumentXML(ByVal oTask As SuperDiaryAPITask)
            Try
                Dim XMLInfo As XElement

                XMLInfo = <LEAP_Data>
                              <PID><%= My.AutomationSettings.HostApplication.Process.Id %></PID>
                              <Action>CreateDocument</Action>
                              <MatterId><%= oTask.MatterGUID.ToString %></MatterId>
                          </LEAP_Data>

                XMLInfo = New XElement(XMLInfo)

                If Not String.IsNullOrEmpty(oTask.PrecedentId) Then
                    XMLInfo.Add(<PrecedentId><%= oTask.PrecedentId %></PrecedentId>)
                End If

                SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, XMLInfo)
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
        End Sub


        ''' <summary>
        ''' Returns a TaskInfo element for the caller to embed and writes nothing itself. The
        ''' empty-GUID exception below is thrown inside the Try, so it is caught and wrapped again.
        ''' Callers receive a BrilaTroException whose inner exception carries the same message.
        ''' </summary>
        Public Function CreateLEAPTaskInfoXML(ByVal oLEAPTask As LEAPTask) As XElement
            Dim XMLInfo As XElement = Nothing
            Try
                If oLEAPTask.TaskGUID = Nothing OrElse oLEAPTask.TaskGUID = Guid.Empty Then
                    Throw New BrilaTroException("Unable to save Task Data as the GUID is empty")
                End If

                ' This changes the task itself. A custom precedent GUID is moved into PrecedentId
                ' and then cleared, but only when PrecedentId is empty. A repeated call therefore
                ' finds PrecedentId set and changes nothing more.
                If oLEAPTask.CustomPrecedentGUID <> Guid.Empty AndAlso String.IsNullOrEmpty(oLEAPTask.PrecedentId) Then
                    oLEAPTask.PrecedentId = oLEAPTask.CustomPrecedentGUID.ToString
                    oLEAPTask.CustomPrecedentGUID = Guid.Empty
                End If

                Dim xmlInfoElement As XElement = <TaskInfo>
                                                     <MatterId><%= oLEAPTask.MatterGUID.ToString %></MatterId>
                                                     <FirmId><%= My.AutomationSettings.FirmGUID.ToString %></FirmId>
                                                     <TaskId><%= oLEAPTask.TaskGUID %></TaskId>
                                                     <PrecedentId><%= oLEAPTask.PrecedentId %></PrecedentId>
                                                     <TaskTemplateId><%= oLEAPTask.TaskTemplateID %></TaskTemplateId>
                                                 </TaskInfo>
                XMLInfo = New XElement(xmlInfoElement)
                ' The due-date element is appended as given, only when the task has one.
                If Not IsNothing(oLEAPTask.DueDateXML) Then XMLInfo.Add(oLEAPTask.DueDateXML)
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
            ' Nothing is returned only if an exception escapes, and that cannot happen because
            ' every catch rethrows.
            Return XMLInfo
        End Function

    End Module
End Namespace
