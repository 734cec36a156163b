' Turns Outlook items into XML messages and writes them to disk, covering time entries, email
' update and cancel notices, and saved email drafts. The time-entry, update and cancel senders
' each build one element, usually starting from CreateStandardPrecedentXML, and save it to the
' shared automation output file path. SendLEAPSaveDraftXML instead saves the mail as a template in
' a folder from DetermineUniqueFolderIndex, saves its attachments there, and writes XML.xml beside
' them. GetConversationId and GetConversationIdFromExplorer supply the draft's conversation id.
' The time-entry and update functions log and show errors and return Failure, while the cancel and
' draft subs wrap errors in BrilaTroException and rethrow them.
Imports System.IO
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.Tools.Toolbox
Imports BrilaTro.Tools.XML.XML
Imports BrilaTro.OfficeApplications.Outlook.Emails

Namespace OfficeApplications.Outlook
Partial Module OutlookLeapMarkup

    ''' <summary>
    ''' oLEAPItem is typed Object, so members such as TimeEntry and MatterGUID are resolved at run
    ''' time. Only the five types named in the Select Case are accepted.
    ''' </summary>
    Public Function SendSaveNewTimeEntryXML(oLEAPItem As Object) As LEAPFunctionResult

        ' Stays Failure unless the XML is saved. Both an unsupported type and a caught exception
        ' return Failure.
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim timeEntryElement As XElement = Nothing
        Dim itemType As Type = oLEAPItem.GetType
        Try

            ' Select Case compares Type objects for equality, so only these exact runtime types
            ' match. A subclass falls through to Case Else.
            Select Case itemType
                Case GetType(PelvaVik)
                    timeEntryElement = CreateStandardPrecedentXML(oLEAPItem, ReturnEnumDescription(ElriZaActions.SaveNewTimeEntry), False)
                    timeEntryElement.Add(<Description><%= GetTimeEntryDescription(oLEAPItem) %></Description>)
                Case GetType(LEAPAppointment), GetType(LEAPTask), GetType(SuperDiaryAPIAppointment), GetType(SuperDiaryAPITask)
                    timeEntryElement = CreateTimeEntryXML(oLEAPItem, itemType)
                Case Else
                    _logger.Debug("SendSaveNewTimeEntryXML Exiting - Unsupported Type")
                    ' Leaves the Try block before anything is written and jumps straight to the
                    ' debug log with result still Failure.
                    Exit Try
            End Select

            ' Added for both branches and holds the elapsed time in seconds, so 1.5 minutes is
            ' written as 90.
            timeEntryElement.Add(<Time_Entry><%= oLEAPItem.TimeEntry.Elapsed.TotalSeconds() %></Time_Entry>)
            SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, timeEntryElement)
            result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        _logger.Debug($"SendSaveNewTimeEntryXML: {result}")
        timeEntryElement = Nothing
        Return result

    End Function
    ''' <summary>
    ''' Builds the text for the Description element. It returns an empty string when the item or its
    ''' MailItem is Nothing, or when an exception is caught.
    ''' </summary>
    Private Function GetTimeEntryDescription(oPelvaVik As PelvaVik) As String

        Dim email As String = String.Empty
        Dim description As String = String.Empty
        Dim ownerName As String = String.Empty
        Try

            If Not oPelvaVik Is Nothing AndAlso Not oPelvaVik.MailItem Is Nothing Then

                ' Sent mail is described by its sender. Unsent mail is described by its first To
                ' recipient.
                If oPelvaVik.MailItem.Sent Then
                    ownerName = oPelvaVik.MailItem.SenderName
                    description = $"Email from sender {ownerName} Re: {oPelvaVik.MailItem.Subject}"

                Else
                    email = oPelvaVik.MailItem.To
                    ' Keeps only the text before the first semicolon, so a To value of "First;
                    ' Second" becomes "First".
                    Dim semicolonLoc As Integer = email.IndexOf(";")
                    If semicolonLoc <> -1 Then
                        email = email.Substring(0, semicolonLoc)
                    End If
                    description = $"Email to {email} Re: {oPelvaVik.MailItem.Subject}"
                End If

            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        Return description

    End Function
    ''' <summary>
    ''' Starts from a LEAP_Data element holding the host process id and the SaveNewTimeEntry action,
    ''' then appends MatterId and Name taken from the appointment or task. Errors are caught here,
    ''' so the caller always gets an element back.
    ''' </summary>
    Private Function CreateTimeEntryXML(oLEAPItem As Object, oLEAPType As Type) As XElement

        Dim matterName As String = String.Empty
        Dim matterId As String = String.Empty
        Dim dataElement As XElement = <LEAP_Data>
                                          <PID><%= My.AutomationSettings.HostApplication.Process.Id %></PID>
                                          <Action><%= ReturnEnumDescription(ElriZaActions.SaveNewTimeEntry) %></Action>
                                      </LEAP_Data>

        Dim oTimeEntryXML As XElement = New XElement(dataElement)

        Try


            If oLEAPType = GetType(LEAPAppointment) OrElse oLEAPType = GetType(SuperDiaryAPIAppointment) Then
                ' An empty GUID leaves MatterId as an empty string rather than writing zeros.
                If CType(oLEAPItem.MatterGUID, Guid) <> Guid.Empty Then
                    matterId = oLEAPItem.MatterGUID.ToString
                End If
                ' The Outlook item's subject is what goes into the Name element.
                If Not String.IsNullOrEmpty(oLEAPItem.AppointmentItem.Subject) Then
                    matterName = oLEAPItem.AppointmentItem.Subject
                End If
            ElseIf oLEAPType = GetType(LEAPTask) OrElse oLEAPType = GetType(SuperDiaryAPITask) Then
                If CType(oLEAPItem.MatterGUID, Guid) <> Guid.Empty Then
                    matterId = oLEAPItem.MatterGUID.ToString
                End If
                If Not String.IsNullOrEmpty(oLEAPItem.TaskItem.Subject) Then
                    matterName = oLEAPItem.TaskItem.Subject
                End If

            Else
                ' Caught by this function's own Catch. The element is then returned with only PID
                ' and Action and no MatterId or Name.
                Throw New BrilaTroException("Unsupported Outlook TimeEntry Type")

            End If


            oTimeEntryXML.Add(<MatterId><%= matterId %></MatterId>)
            oTimeEntryXML.Add(<Name><%= matterName %></Name>)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oTimeEntryXML

    End Function

    ''' <summary>
    ''' Saves an UpdateDocumentTC element to the automation output file and then raises the
    ''' UpdateEmail request event.
    ''' </summary>
    Public Function SendUpdateEmailMessgae(oPelvaVik As PelvaVik) As LEAPFunctionResult

        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim updateElement As XElement = Nothing
        Try
            updateElement = CreateStandardPrecedentXML(oPelvaVik, ReturnEnumDescription(ElriZaActions.UpdateDocumentTC), False)
            SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, updateElement)
            ' Raised only after SaveXML returns. A failed save skips the event and leaves the
            ' result as Failure.
            OutlookEmail.RaiseEventRequestSent(ReturnEnumDescription(EmailEvents.UpdateEmail))
            result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        updateElement = Nothing
        Return result

    End Function
    ''' <summary>
    ''' Writes a CancelDocumentTC element for the draft. Failures are rethrown as BrilaTroException,
    ''' so the caller must handle them.
    ''' </summary>
    Public Sub SendLEAPCancelDraftXML(oPelvaVik As PelvaVik)
        Dim cancelElement As XElement = Nothing
        Try
            cancelElement = CreateStandardPrecedentXML(oPelvaVik, ReturnEnumDescription(ElriZaActions.CancelDocumentTC), False)
            ' Billable and ActionType are added only when AutoTimeEnabled is set in
            ' AutomationSettings.
            If My.AutomationSettings.AutoTimeEnabled Then
                cancelElement.Add(New XElement("Billable", oPelvaVik.IsBillable.ToString))
                cancelElement.Add(New XElement("ActionType", 2))
            End If
            SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, cancelElement)
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            cancelElement = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ConversationId of the mail selected in the active Explorer, but only when it
    ''' matches parentInternetMessageId. Otherwise it returns an empty string, and exceptions are
    ''' logged and also give an empty string.
    ''' </summary>
    Public Function GetConversationIdFromExplorer(ByVal parentInternetMessageId As String) As String
        Dim conversationId As String = ""
        Try
            If Not Outlook.OutlookApplication.ActiveExplorer Is Nothing AndAlso Not Outlook.OutlookApplication.ActiveExplorer.Selection Is Nothing AndAlso Outlook.OutlookApplication.ActiveExplorer.Selection.Count > 0 Then
                ' Outlook selection collections are 1-based, so this takes the first selected
                ' item.
                Dim item = Outlook.OutlookApplication.ActiveExplorer.Selection(1)
                If Not item Is Nothing AndAlso TypeOf item Is Microsoft.Office.Interop.Outlook.MailItem Then
                    Dim propertyAccessor As LEAPMAPIPropertyAccessor = New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaEmails, item.PropertyAccessor)

                    ' The property read through the accessor must equal parentInternetMessageId
                    ' exactly, or no id is taken.
                    If Not propertyAccessor Is Nothing AndAlso propertyAccessor.GetStandardProperty("http://schemas.microsoft.com/mapi/proptag/0x1035001F") = parentInternetMessageId Then
                        conversationId = item.ConversationId
                    End If
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return conversationId
    End Function

    ''' <summary>
    ''' Fallback order: the item's own ConversationId, then the parent info from
    ''' GetParentPelvaVikInfo, then the Explorer selection, then the MailItem's ConversationId. On
    ''' an exception it returns whatever value had been reached, which may be Nothing.
    ''' </summary>
    Private Function GetConversationId(oPelvaVik As PelvaVik) As String
        Dim conversationId As String
        Try
            conversationId = oPelvaVik.ConversationId
            If String.IsNullOrEmpty(conversationId) Then

                ' A non-null parent info is used as-is, even when its ConversationId is empty.
                Dim parentEmailInfo = Outlook.GetParentPelvaVikInfo(oPelvaVik)

                If Not parentEmailInfo Is Nothing Then
                    conversationId = parentEmailInfo.ConversationId
                ElseIf String.IsNullOrEmpty(conversationId) Then
                    conversationId = GetConversationIdFromExplorer(oPelvaVik.ParentInternetMessageId)
                    If String.IsNullOrEmpty(conversationId) Then
                        conversationId = oPelvaVik.MailItem.ConversationId
                    End If
                End If

                Return conversationId

            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return conversationId
    End Function


    ''' <summary>
    ''' Needs oPelvaVik.MailItem to be set. The template, the attachments and XML.xml all go into
    ''' the same folder, and every failure is rethrown as BrilaTroException.
    ''' </summary>
    Public Sub SendLEAPSaveDraftXML(oPelvaVik As PelvaVik, bCancelDraft As Boolean, Optional timeEntryOverride As TimeSpan? = Nothing, Optional prioritiseSubjectAsName As Boolean = False, Optional sendTimeDetails As Boolean = True)

        Dim xSaveDraftElement As XElement = Nothing
        Dim oDirectory As DirectoryInfo
        Dim oFile As FileInfo
        Dim dAttachments = New Dictionary(Of String, String)
        Try
            oDirectory = My.DirectoryPaths.DirectoryPaths.DetermineUniqueFolderIndex(My.DirectoryPaths.DirectoryPaths.EmailProfile)
            ' A fresh GUID file name keeps each .oft template in the folder distinct.
            oFile = New FileInfo(Path.Combine(oDirectory.FullName, $"{Guid.NewGuid()}.oft"))

            oPelvaVik.MailItem.SaveAs(oFile.FullName, Microsoft.Office.Interop.Outlook.OlSaveAsType.olTemplate)

            Dim recipients = New OutlookRecipientsInfo(oPelvaVik)
            Dim actionType As AutoTimeActionType = AutoTimeActionType.Draft
            Dim originDocumentId As String = ""
            ' An empty origin GUID is sent as an empty OriginDocumentGuid rather than as a zero
            ' GUID.
            If oPelvaVik.OriginDocumentGUID <> Guid.Empty Then
                originDocumentId = oPelvaVik.OriginDocumentGUID.ToString()
            End If

            Dim elementName As XElement = <LEAP_Outlook_E_mail_Data>
                                              <PID><%= My.AutomationSettings.HostApplication.Process.Id %></PID>
                                              <Action><%= ReturnEnumDescription(ElriZaActions.SaveEmailDraft) %></Action>
                                              <Code_Document><%= oPelvaVik.DocumentGUID.ToString %></Code_Document>
                                              <MatterId><%= oPelvaVik.MatterGUID.ToString %></MatterId>
                                              <Name><%= oPelvaVik.GetEmailNameOrSubject(prioritiseSubjectAsName) %></Name>
                                              <Current_Path><%= oFile %></Current_Path>
                                              <OriginDocumentGuid><%= originDocumentId %></OriginDocumentGuid>
                                              <ConversationId><%= GetConversationId(oPelvaVik) %></ConversationId>
                                              <InternetMessageId><%= oPelvaVik.InternetMessageId %></InternetMessageId>
                                              <ParentInternetMessageId><%= oPelvaVik.ParentInternetMessageId %></ParentInternetMessageId>
                                              <E_Mail_Address_To><%= recipients.ToEmails %></E_Mail_Address_To>
                                              <E_Mail_Address_To_Name><%= recipients.ToNames %></E_Mail_Address_To_Name>
                                              <E_Mail_Address_CC><%= recipients.CCEmails %></E_Mail_Address_CC>
                                              <E_Mail_Address_CC_Name><%= recipients.CCNames %></E_Mail_Address_CC_Name>
                                              <E_Mail_Address_From><%= recipients.SenderEmail %></E_Mail_Address_From>
                                              <E_Mail_Address_From_Name><%= recipients.SenderName %></E_Mail_Address_From_Name>
                                              <E_Mail_Address_Sender_Name><%= recipients.SenderName %></E_Mail_Address_Sender_Name>
                                              <Cancel><%= bCancelDraft.ToString %></Cancel>
                                              <ActionType><%= CInt(actionType) %></ActionType>
                                          </LEAP_Outlook_E_mail_Data>
            ' Optional elements are appended to this element below, in a fixed order.
            xSaveDraftElement = New XElement(elementName)

            ' This reads AutoTimeEnabled from PublicInformation, whereas the cancel path reads
            ' My.AutomationSettings.
            If BrilaTro.[Public].PublicInformation.AutoTimeEnabled Then
                xSaveDraftElement.Add(<Billable><%= oPelvaVik.IsBillable.ToString %></Billable>)
            End If
            ' The callback element is added as-is when one is present.
            If Not IsNothing(oPelvaVik.CallBack) Then
                xSaveDraftElement.Add(oPelvaVik.CallBack)
            End If

            If Not String.IsNullOrEmpty(oPelvaVik.FolderId) Then
                xSaveDraftElement.Add(<FolderId><%= oPelvaVik.FolderId %></FolderId>)
            End If
            ' Reports the former matter only when the draft is not a front-end reply or forward
            ' and the matter really changed. Clearing PreviousMatterGUID to Guid.Empty stops later
            ' saves from reporting it again.
            If oPelvaVik.FrontEndReplyOrForward = False AndAlso oPelvaVik.PreviousMatterGUID <> Guid.Empty AndAlso oPelvaVik.PreviousMatterGUID <> oPelvaVik.MatterGUID Then
                xSaveDraftElement.Add(<FormerDetail><MatterId><%= oPelvaVik.PreviousMatterGUID.ToString %></MatterId></FormerDetail>)
                oPelvaVik.PreviousMatterGUID = Nothing
            End If

            ' References are created before saving, and SaveMessageAndAttachments fills
            ' dAttachments with GUID keys and name values.
            oPelvaVik.CreateAttachmentReferences()
            Dim result = oPelvaVik.SaveMessageAndAttachments(oDirectory, dAttachments, oFile, Microsoft.Office.Interop.Outlook.OlSaveAsType.olTemplate, False)
            ' Any nonzero save result ends the sub without writing XML.xml.
            If CInt(result) <> 0 Then Exit Sub
            ' A nonzero count converts to True, so the Attachments element is only written when
            ' there is at least one entry.
            If dAttachments.Count Then
                Dim xSAEAttachments As XElement = <Attachments></Attachments>
                Dim attachElement = New XElement(xSAEAttachments)
                For Each keyValuePair As KeyValuePair(Of String, String) In dAttachments
                    ' Each dictionary key becomes a GUID element and each value becomes a Name
                    ' element.
                    attachElement.Add(<Attachment><Name><%= keyValuePair.Value %></Name><GUID><%= keyValuePair.Key %></GUID></Attachment>)
                Next
                xSaveDraftElement.Add(attachElement)
            End If
            ' Timing is sent only when the draft has an open time and sendTimeDetails is True.
            If oPelvaVik.DateOpened.HasValue Then
                If sendTimeDetails Then
                    Dim advancedTimingInfo As AutoTimeOverrides = oPelvaVik.AdvancedActivityProperties()
                    ' Without advanced properties, the elapsed time comes from timeEntryOverride
                    ' if given, otherwise from the item's TimeEntry.
                    If advancedTimingInfo Is Nothing Then
                        Dim dateClosedActivity As DateTime = DateTime.Now()
                        ' Assigning the Double to an Integer rounds to the nearest whole second,
                        ' so 90.6 seconds becomes 91.
                        Dim secondsElapsed As Integer = If(timeEntryOverride.HasValue(),
                            timeEntryOverride.Value().TotalSeconds(),
                            oPelvaVik.TimeEntry.Elapsed.TotalSeconds())
                        CommonXML.SetActivityXML(xSaveDraftElement, oPelvaVik.DateOpened.Value.LocalDateTime, dateClosedActivity, secondsElapsed)
                        ' This path passes 0 as the last argument, while the advanced path passes
                        ' its elapsed milliseconds.
                        CommonXML.SetActiveTimeFragmentsXML(xSaveDraftElement, oPelvaVik.DateOpened.Value.LocalDateTime, oPelvaVik.ActiveTimeFragments(), 0)
                    Else
                        ' With advanced properties, their TimeElapsed supplies both the seconds
                        ' and the millisecond value, and TimeRecordingStaffId is added.
                        CommonXML.SetActivityXML(xSaveDraftElement, oPelvaVik.DateOpened.Value.LocalDateTime, DateTime.Now(), advancedTimingInfo.TimeElapsed.TotalSeconds())
                        CommonXML.SetActiveTimeFragmentsXML(xSaveDraftElement, oPelvaVik.DateOpened.Value.LocalDateTime, oPelvaVik.ActiveTimeFragments(), advancedTimingInfo.TimeElapsed.TotalMilliseconds)
                        Dim appSpecific As XElement = <TimeRecordingStaffId><%= advancedTimingInfo.TimeRecordingStaffId %></TimeRecordingStaffId>
                        xSaveDraftElement.Add(appSpecific)
                    End If
                End If
            End If
            ' XML.xml is written last, after the template and attachments exist in the same
            ' folder.
            SaveXML(Global_mMiscellaneous.CombinePath(oDirectory.FullName, "XML.xml"), xSaveDraftElement)
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            xSaveDraftElement = Nothing
            oDirectory = Nothing
            oFile = Nothing
        End Try
    End Sub


End Module
End Namespace
