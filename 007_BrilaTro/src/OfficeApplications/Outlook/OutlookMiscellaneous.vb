Imports System.Runtime.InteropServices
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Outlook
    Public Module OutlookMiscellaneous

        Private Const erFindRefTag As Integer = 1
        Private Const erCaptureFirmCode As Integer = 2
        Private Const erFindMatterMarker As Integer = 3
        Private Const erCaptureMatterNumber As Integer = 4
        Private Const erFindOriginMarker As Integer = 5
        Private Const erCaptureOrigin As Integer = 6
        Private Const erAssignValueToVariables As Integer = 7
        Private Const erProcessComplete As Integer = 8
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("OutlookMiscellaneous")

        Public Sub CreateMailReferences()
            Dim objOutlookInboundFolder As Object
            Dim objOutlookSentFolder As Object
            Dim objOutlookDraftsFolder As Object
            Dim objOutlookTaskFolder As Object
            Try
                objOutlookInboundFolder = Outlook.OutlookApplication.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
                objOutlookSentFolder = Outlook.OutlookApplication.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail)
                objOutlookDraftsFolder = Outlook.OutlookApplication.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts)
                objOutlookTaskFolder = Outlook.OutlookApplication.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)

                Outlook.OutlookDeletedItems = Outlook.OutlookApplication.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)

                Outlook.OutlookInbox = objOutlookInboundFolder
                Outlook.OutlookDrafts = objOutlookDraftsFolder
                Outlook.OutlookSentItems = objOutlookSentFolder
                Outlook.OutlookTaskItems = objOutlookTaskFolder
                'is there an LEAP Inbox?
                Dim ifoundLEAPInboundFolder As Boolean = False
                ' Outlook folder collections are 1-based. Names are compared case-insensitively.
                For index As Integer = 1 To objOutlookInboundFolder.Folders.Count
                    If objOutlookInboundFolder.Folders(index).Name.ToString.ToUpper = "Inbound LEAP Matter Based Emails".ToUpper Then
                        Outlook.LEAPInbox = objOutlookInboundFolder.Folders(index)
                        ifoundLEAPInboundFolder = True
                        Exit For
                    End If
                Next
                If ifoundLEAPInboundFolder = False Then
                    If My.OutlookSettings.MoveAssignedEmail = True Then
                        ' The LEAP inbox and sent folders are created only when MoveAssignedEmail
                        ' is on. Otherwise LEAPInbox and LEAPSentItems keep whatever value they
                        ' already had.
                        Outlook.LEAPInbox = objOutlookInboundFolder.Folders.Add("Inbound LEAP Matter Based Emails", Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
                    End If
                End If
                'is there an LEAP SentItem
                Dim ifoundLEAPSentFolder As Boolean = False
                For index As Integer = 1 To objOutlookSentFolder.Folders.Count
                    If objOutlookSentFolder.Folders.Item(index).Name.ToString.ToUpper = "Outbound LEAP Matter Based Emails".ToUpper Then
                        Outlook.LEAPSentItems = objOutlookSentFolder.Folders.Item(index)
                        ifoundLEAPSentFolder = True
                        Exit For
                    End If
                Next
                If ifoundLEAPSentFolder = False Then
                    If My.OutlookSettings.MoveAssignedEmail = True Then
                        ' With no type given, the new folder takes the type of its parent folder.
                        Outlook.LEAPSentItems = objOutlookSentFolder.Folders.Add("Outbound LEAP Matter Based Emails")
                    End If
                End If
                ' Views are set here, after the inbox and sent folders are resolved and before the
                ' task folder.
                SetViews()

                'is there an task Folder
                Dim ifoundleapTaskFolder As Boolean = False
                For index As Integer = 1 To objOutlookTaskFolder.Folders.Count
                    If objOutlookTaskFolder.Folders.Item(index).Name.ToString.ToUpper = "LEAP Tasks".ToUpper Then
                        Outlook.LEAPTaskItems = objOutlookTaskFolder.Folders.Item(index)
                        ifoundleapTaskFolder = True
                        Exit For
                    End If
                Next
                If ifoundleapTaskFolder = False Then
                    ' Unlike the mail folders, the task folder is always created when it is
                    ' missing.
                    Outlook.LEAPTaskItems = objOutlookTaskFolder.Folders.Add("LEAP Tasks")
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
            objOutlookInboundFolder = Nothing
            objOutlookSentFolder = Nothing
            objOutlookDraftsFolder = Nothing
            objOutlookTaskFolder = Nothing
        End Sub

        Private Sub SetViews()
            SetFolderView(Outlook.LEAPInbox, Outlook.OutlookInbox)
            SetFolderView(Outlook.LEAPSentItems, Outlook.OutlookSentItems)
        End Sub

        Public Function GetTimeRecordedMatterFlag(matterGUID As Guid) As Boolean
            Dim recorded As Boolean
            Dim fieldToGet = "Matter/Financial/TimeRecordedMatter"
            Dim fields As New List(Of String) From {fieldToGet}
            Dim result = ServiceLocator.Resolve(Of ILeapRequestService).GetXmlValues("Matter", String.Empty, matterGUID.ToString(), fields)
            If result.ContainsKey(fieldToGet) Then
                ' A missing field leaves the flag False.
                recorded = Extension.ToBoolean(result(fieldToGet))
            End If
            Return recorded
        End Function
        ''' <summary>
        ''' Parses through the message body looking for LEAP Email Referencing for why to route this email. 
        ''' </summary>
        ''' <param name="oPelvaVik"></param>
        ''' <param name="listOfAutoRouteProps">Pass in an empty list since multiple LEAP routing can be found in the message body or cc'd to an email. When the function returns, it will contained the reference to route</param>
        Public Sub ParseMessageBodyForAutoRouting(ByRef oPelvaVik As PelvaVik, ByRef listOfAutoRouteProps As List(Of LEAPAutoRoutingProps))
            ' If() falls back to MailItem.Body only when SafeMailItem.Body is Nothing. An empty
            ' string is still used as the body.
            ParseMessageBodyForAutoRouting(If(oPelvaVik.SafeMailItem.Body, oPelvaVik.MailItem.Body), listOfAutoRouteProps)
        End Sub

        ''' <summary>
        ''' Parses through the message body looking for LEAP Email Referencing for why to route this email. 
        ''' </summary>
        ''' <param name="sMsgBody">The message body to parse through.</param>
        ''' <param name="listOfAutoRouteProps">Pass in an empty list since multiple LEAP routing can be found in the message body or cc'd to an email. When the function returns, it will contained the reference to route</param>
        Public Sub ParseMessageBodyForAutoRouting(ByVal sMsgBody As String, ByRef listOfAutoRouteProps As List(Of LEAPAutoRoutingProps))
            Dim ix As Integer
            Dim iStartFirmGUIDPos As Integer
            Dim iEndFirmGUIDPos As Integer
            Dim iStartMatRefPos As Integer
            Dim iEndMatRefPos As Integer
            Dim iStartOriginGUIDPos As Integer
            Dim iEndOriginGUIDPos As Integer
            Dim sFirmGUID As String
            Dim sMatRef As String
            Dim sOriginGUID As String
            Dim bHasOriGin As Boolean = False

            Try
                Do
                    ' Each new search starts one character after the previous tag's firm GUID
                    ' start, so each tag is read once and the loop always moves forward. On the
                    ' first pass the position goes from 0 to 1, because InStr is 1-based. The loop
                    ' ends only when no further tag is found.
                    iStartFirmGUIDPos += 1

                    'initialize pointers
                    iEndFirmGUIDPos = 0
                    iStartMatRefPos = 0
                    iEndMatRefPos = 0
                    sFirmGUID = String.Empty
                    sMatRef = String.Empty
                    sOriginGUID = String.Empty

                    ' These run as numbered steps 1 to 8 in order for each tag. Each step relies
                    ' on positions set by the step before it.
                    For ix = erFindRefTag To erProcessComplete
                        Select Case (ix)

                            'find the ref marker in the message header
                        Case erFindRefTag
                            ' Only the fixed part of the reference template is searched for. Its
                            ' first 24 characters are "LEAP EMAIL REFERENCE |F:", so adding 24
                            ' below moves the position to the first character of the firm GUID.
                            ' Both the body and the marker are upper-cased, so the match ignores
                            ' case.
                            iStartFirmGUIDPos = InStr(iStartFirmGUIDPos, UCase(sMsgBody), _
                                Left(UCase("LEAP Email Reference |F:{0}|M:{1}|O:{2}| (Please do not delete)"), 24), CompareMethod.Text)
                            If iStartFirmGUIDPos = 0 Then Exit Do
                            iStartFirmGUIDPos += 24

                            ''
                            'Find the end of the firm guid
                        Case erCaptureFirmCode
                            iEndFirmGUIDPos = InStr(iStartFirmGUIDPos, UCase(sMsgBody), "|", CompareMethod.Text)
                            ' A missing closing pipe or "M:" marker drops only this tag. Exit For
                            ' leaves the step loop, and the outer Do carries on searching after
                            ' it.
                            If iEndFirmGUIDPos = 0 Then Exit For

                            ''
                            'Find the mat ref marker
                        Case erFindMatterMarker
                            ' This takes the first "M:" at or after the pipe that closes the firm
                            ' GUID.
                            iStartMatRefPos = InStr(iEndFirmGUIDPos, UCase(sMsgBody), "M:", CompareMethod.Text)
                            If iStartMatRefPos = 0 Then Exit For
                            iStartMatRefPos += 2

                            ''
                            'Find the end of the mat ref marker
                        Case erCaptureMatterNumber
                            iEndMatRefPos = InStr(iStartMatRefPos, UCase(sMsgBody), "|", CompareMethod.Text)
                            If iEndMatRefPos = 0 Then Exit For

                        ' The origin part is optional. If there is no "O:", or no pipe after it,
                        ' the entry gets the empty GUID text as its origin.
                        Case erFindOriginMarker
                            iStartOriginGUIDPos = InStr(iEndMatRefPos, UCase(sMsgBody), "O:", CompareMethod.Text)
                            If iStartOriginGUIDPos = 0 Then
                                bHasOriGin = False
                            Else
                                bHasOriGin = True
                                iStartOriginGUIDPos += 2
                            End If
                        Case erCaptureOrigin
                            If bHasOriGin = True Then

                                iEndOriginGUIDPos = InStr(iStartOriginGUIDPos, UCase(sMsgBody), "|", CompareMethod.Text)
                                If iEndOriginGUIDPos = 0 Then
                                    bHasOriGin = False
                                End If

                            End If
                        Case erAssignValueToVariables
                            ' InStr and Mid are both 1-based, so end minus start is the value's
                            ' length without the closing pipe. For example, in "LEAP Email
                            ' Reference |F:abc|M:12|", the firm GUID starts at 25 and its pipe is
                            ' at 28, so it is 3 characters: "abc". Values are cut from the
                            ' original body, not the upper-cased copy, so their case is kept.
                            sFirmGUID = Mid(sMsgBody, iStartFirmGUIDPos, iEndFirmGUIDPos - iStartFirmGUIDPos)
                            sMatRef = Mid(sMsgBody, iStartMatRefPos, iEndMatRefPos - iStartMatRefPos)
                            If bHasOriGin = True Then
                                sOriginGUID = Mid(sMsgBody, iStartOriginGUIDPos, iEndOriginGUIDPos - iStartOriginGUIDPos)
                            Else
                                sOriginGUID = System.Guid.Empty.ToString
                            End If

                        Case erProcessComplete
                            ' Only tags for this firm are kept. The comparison is case-sensitive
                            ' against Guid.ToString, which gives lowercase hyphenated text, so a
                            ' firm GUID written in another case or format is ignored. Each
                            ' matching tag is added, so a repeated tag gives repeated entries.
                            If sFirmGUID = My.AutomationSettings.FirmGUID.ToString Then
                                Dim aroute As New LEAPAutoRoutingProps
                                aroute.FirmGUID = sFirmGUID
                                aroute.MatterReference = sMatRef
                                aroute.OriginDocumentGUID = sOriginGUID
                                listOfAutoRouteProps.Add(aroute)
                            End If

                        End Select
                    Next
                Loop

            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Sub

        ''' <summary>
        '''  Returns the parent folder Entry ID that has a recognized LEAP OOM folder as its trueparent
        ''' </summary>
        ''' <param name="oFolder">Outlook Folder Object</param>
        ''' <returns>Parent Folder Entry ID</returns>
        Public Function GetParentFolderEntryID(ByVal oFolder As Object) As String
            Dim sFolderEntryID As String = String.Empty
            Try
                ' The Namespace object is named "MAPI". Walking Parent upwards until it is reached
                ' returns the EntryID of the top folder of the store. Any other failure returns an
                ' empty string.
                Select Case UCase(oFolder.Parent.Name)
                    Case "MAPI"    'we've reached the top folder.
                        sFolderEntryID = oFolder.EntryID
                    Case Else    'shift everything up.
                        sFolderEntryID = GetParentFolderEntryID(oFolder.Parent)
                End Select
            Catch oExNoParent As MissingMemberException
                _logger.Error(oExNoParent, Nothing)
                sFolderEntryID = oFolder.EntryID
            Catch ExNOParent As Exception
                _logger.Error(ExNOParent, Nothing)
            End Try
            Return sFolderEntryID
        End Function

        Public Sub AutoRoute(ByVal oPelvaVik As PelvaVik)
            Dim listOfAutoRouteProps As New List(Of LEAPAutoRoutingProps)
            Dim sMsgBody As String
            Dim sMsgSubject As String
            'check the message body for a LEAP reply Reference
            Try
                sMsgBody = oPelvaVik.SafeMailItem.Body
                sMsgSubject = oPelvaVik.SafeMailItem.Subject
                ParseMessageBodyForAutoRouting(oPelvaVik, listOfAutoRouteProps)
                For Each autoRoutingProp As LEAPAutoRoutingProps In listOfAutoRouteProps
                    Dim matterReference As String = autoRoutingProp.MatterReference
                    Dim selectedMatterXML As System.Xml.Linq.XElement = My.Matters.MatterInformation.SearchForAutoRouting(matterReference)
                    If Not IsNothing(selectedMatterXML) Then
                        'flag for auto routed email
                        oPelvaVik.AutoRoutedEmail = True
                        ' The flag is saved before the matter details are applied and written back
                        ' afterwards. This way routing leaves the reply or forward state as it
                        ' was.
                        Dim isMessageFrontEndReplyOrForward As Boolean = oPelvaVik.FrontEndReplyOrForward
                        Dim sFileNumber = selectedMatterXML.<FileNumber>.Value
                        Dim sMatterGUID = New Guid(selectedMatterXML.@guid)
                        _logger.Info(String.Format("Email {0} is being assigned to matter {1}- {2} due to auto routing", GetEmailName(oPelvaVik), sFileNumber, sMatterGUID))
                        ' Each matching tag calls this in turn, so with several tags the last
                        ' match found is applied last.
                        oPelvaVik.SetActualMatterBasedDetail(sFileNumber, sMatterGUID, "", False, False)

                        'send google analytics
                        Extension.SendEventUsingSourceToGoogle("AutoRoutedEmail", oPelvaVik.Source)
                        oPelvaVik.FrontEndReplyOrForward = isMessageFrontEndReplyOrForward
                    End If
                Next
            Catch ex As Exception
                ' Failures here are only logged, with no message shown to the user.
                _logger.Error(ex, Nothing)
            End Try
        End Sub

        Friend Sub PopulateUserAlias()
            Try
                If Not IsNothing(OutlookApplication) Then
                    For Each oAccount In OutlookApplication.Session.Accounts
                        AddUserAlias(oAccount.DisplayName)
                        AddUserAlias(oAccount.SMTPAddress)
                        AddUserAlias(oAccount.CurrentUser.Name)
                    Next
                End If
            Catch ex As Exception
                _logger.Debug(ex, Nothing)
            End Try

            ' This line is outside the Try, so a failure reading the RDO session's address reaches
            ' the caller. Account failures above are only logged at Debug level.
            AddUserAlias(RDOSession.CurrentUser.SMTPAddress)

        End Sub
        ''' <summary>
        ''' Sets the message body, looking first for the path to any HTML body, then looking in the actual XML for the body
        ''' </summary>
        ''' <param name="oMailItem">oMailItem to manipulate</param>
        ''' <param name="oXML">XML </param>
        Friend Sub SetMessageBody(ByRef oMailItem As Object, ByVal oXML As System.Xml.Linq.XElement)
            Dim sHTMLBodyFullPath As String = String.Empty
            Try
                sHTMLBodyFullPath = oXML.Elements("EmailInformation").Elements("PathToHTMLBody").Value
                'If from clipboard then exit

                If Not String.IsNullOrEmpty(oXML.Elements("EmailInformation").Elements("CopiedToClipboard").Value) Then
                    If SetBodyFromClipboard(oMailItem) Then Exit Sub
                End If
                'this sets the text body with the XML
                If Not String.IsNullOrEmpty(sHTMLBodyFullPath) Then
                    SetHTMLBody(oMailItem, oXML, sHTMLBodyFullPath)
                Else
                    'Otherwise if we have the body in the XML then let's set it with what LEAP is providing
                    If IsNothing(oXML.Elements("EmailInformation").Elements("Body").FirstOrDefault) Then Exit Sub
                    ' A missing or empty Body element leaves the mail body unchanged.
                    If String.IsNullOrEmpty(oXML.Elements("EmailInformation").Elements("Body").Value) Then Exit Sub
                    oMailItem.Body = oXML.Elements("EmailInformation").Elements("Body").Value
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Sub

        ''' <summary>
        ''' This method will add text to the message body of Outlook when replying to an email etc.
        ''' </summary>
        ''' <param name="sHTML">The original HTML </param>
        ''' <param name="sBodyText">The body text being used to reply to an email.</param>
        ''' <param name="oInspector">oMailItem.GetInspector.  For ReplyAll, Reply, ForwardEmail, INCOMPLETE!.</param>
        Private Function AddTextToMessageBody(ByVal sHTML As String, ByVal sBodyText As String, ByVal oInspector As Object) As String
            ' These defaults are used when the Formatting bar has no font or size boxes.
            Dim sFontFace As String = "Arial"
            Dim sFontSize As String = "10"
            Dim iPosition As Integer = 0
            Dim sTmpHTML As String
            Try
                'THen get the html with the replyer position
                iPosition = InStr(InStr(sHTML.ToUpper, "<BODY"), sHTML.ToUpper, ">")

                'Get the FONT
                With oInspector.CommandBars("Formatting")
                    For Each oControl In .Controls
                        ' Type 4 is a combo box control. Captions include the "&" accelerator, so
                        ' that is matched as well.
                        If oControl.Type = 4 Then
                            Try
                                Select Case UCase(oControl.Caption)
                                    Case "&FONT:"
                                        sFontFace = oControl.Text
                                    Case "&FONT SIZE:"
                                        sFontSize = oControl.Text
                                End Select
                            Catch ex As Exception
                                _logger.Error(ex, Nothing)
                            End Try
                        End If
                    Next
                End With

                sTmpHTML = sHTML.Substring(0, iPosition) & "<P><SPAN style=""font-size:" & sFontSize & "pt; font-family:" & sFontFace & """>" & sBodyText & "</SPAN></P>" & sHTML.Substring(iPosition)
            Catch ex As Exception
                'if there was any error in reading and storing the, just attach the body with the original message
                _logger.Error(ex, Nothing)
                sTmpHTML = sHTML.Substring(0, iPosition) & "<P>" & sBodyText & "</P>" & sHTML.Substring(iPosition)
            End Try
            Return sTmpHTML
        End Function

        Public Function GetItemFromCollection(ByVal oCurrentItem As Object, ByRef oReturnedObject As LEAPAppointment) As LEAPFunctionResult
            Dim oComparisonEntry As DictionaryEntry
            GetItemFromCollection = LEAPFunctionResult.Failure
            Try
                For Each oComparisonEntry In LEAPAppointmentCollection
                    oReturnedObject = oComparisonEntry.Value
                    ' oReturnedObject is set before each comparison. On Failure it holds the last
                    ' entry checked, or keeps its old value if the collection is empty, so callers
                    ' must check the result first.
                    If oReturnedObject.AppointmentItem.Equals(oCurrentItem) Then
                        GetItemFromCollection = LEAPFunctionResult.Success
                        Exit Try
                    End If

                Next
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Function

        Public Function GetItemFromSuperDiaryApiCollection(ByVal oCurrentItem As Object, ByRef oReturnedObject As SuperDiaryAPIAppointment) As LEAPFunctionResult
            Dim oComparisonEntry As DictionaryEntry
            GetItemFromSuperDiaryApiCollection = LEAPFunctionResult.Failure
            ' The cast runs outside the Try, so a non-appointment object raises to the caller
            ' instead of being logged. Nothing passes through as Nothing.
            Dim currentAppointmentItem = CType(oCurrentItem, Microsoft.Office.Interop.Outlook.AppointmentItem)
            Try
                If IsNothing(currentAppointmentItem) Then
                    _logger.Debug("GetItemFromSuperDiaryApiCollection() - oCurrentItem is nothing, could not retrieve task.")
                    Exit Try
                End If

                If Not SuperDiaryAPIAppointmentCollection Is Nothing Then
                    If Not IsAppointmentItemIsStillAccessible(currentAppointmentItem) Then
                        _logger.Debug("GetItemFromSuperDiaryApiCollection() - we cannot access oCurrentItem. It may already been disposed, moved or deleted.")
                        Exit Try
                    End If

                    For Each oComparisonEntry In SuperDiaryAPIAppointmentCollection
                        oReturnedObject = oComparisonEntry.Value
                        ' Keys must be built the same way as when the appointment was added, so
                        ' both sides use GetAppointmentCollectionKey.
                        If oComparisonEntry.Key.ToString = GetAppointmentCollectionKey(currentAppointmentItem) Then
                            GetItemFromSuperDiaryApiCollection = LEAPFunctionResult.Success
                            Exit For
                        End If
                    Next
                Else
                    ' The first call with no collection creates an empty one and returns Failure.
                    SuperDiaryAPIAppointmentCollection = New Hashtable
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Function
        ''' <summary>
        ''' Get the key to use as the collection index for the appointmentitem.
        ''' </summary>
        ''' <param name="appoinmentItem">New appointment item to be created by SuperDiary</param>
        ''' <returns>Legacy - If GlobalAppointmentID is not defined use the creation time. 
        '''          New - Return the GLobalAppointmentId of the appointment item.</returns>
        Public Function GetAppointmentCollectionKey(appoinmentItem As Microsoft.Office.Interop.Outlook.AppointmentItem) As String
            ' Without a GlobalAppointmentID, the key is the creation time as 17 digits: month,
            ' day, four-digit year, 24-hour hour, minutes, seconds and milliseconds. Two items
            ' created in the same millisecond would share a key.
            If String.IsNullOrEmpty(appoinmentItem.GlobalAppointmentID) Then Return appoinmentItem.CreationTime.ToString("MMddyyyyHHmmssfff")
            Return appoinmentItem.GlobalAppointmentID
        End Function

        Private Function IsAppointmentItemIsStillAccessible(oCurrentItem As Object) As Boolean
            Try
                'it's possible that the itm may have already been deleted so test for it and if it is, log and don't do anything with it.
                Dim sTest As String = oCurrentItem.Body
                Return True
            Catch objException As Exception
                _logger.Error(objException, Nothing)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Search the entire collection for an email with this specific guid.
        ''' </summary>
        ''' <param name="oEmail">PelvaVik object.</param>
        ''' <returns>Boolean True is it exisits, False is not in the collection already.</returns>
        Friend Function GUIDExistsInCollection(ByVal oEmail As PelvaVik) As Boolean
            GUIDExistsInCollection = False
            Try
                ' A missing EmailCollection throws here. The error is logged and shown, and False
                ' is returned.
                For Each oComparisonEntry As DictionaryEntry In EmailCollection
                    If oEmail.DocumentGUID = CType(oComparisonEntry.Value.DocumentGUID, System.Guid) Then
                        GUIDExistsInCollection = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Function

        ''' <summary>
        ''' This function will return a PelvaVik item based on the current email selected.
        ''' </summary>
        ''' <param name="oCurrentItem">The selected mail in Outlook</param>
        ''' <param name="oReturnedObject">The PelvaVik Object if found</param>
        ''' <returns>The LEAP function result, success, failure, etc..</returns>
        Public Function GetItemFromCollection(ByVal oCurrentItem As Object, ByRef oReturnedObject As PelvaVik) As LEAPFunctionResult
            Dim oComparisonEntry As DictionaryEntry
            GetItemFromCollection = LEAPFunctionResult.Failure
            Try
                If Not EmailCollection Is Nothing Then
                    For Each oComparisonEntry In EmailCollection
                        oReturnedObject = oComparisonEntry.Value
                        If Not IsNothing(oReturnedObject.MailItem) Then
                            ' This is a reference check on the mail object, not a comparison of
                            ' its contents.
                            If oCurrentItem Is oReturnedObject.MailItem Then
                                GetItemFromCollection = LEAPFunctionResult.Success
                                Exit Try
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Function

        ''' <summary>
        ''' This function will return a PelvaVik item based on the EmailGuid
        ''' </summary>
        ''' <param name="oEmailGuid">EmailGuid of the PelvaVik object.</param>
        ''' <param name="oReturnedObject">The PelvaVik Object if found</param>
        ''' <returns>The LEAP function result, success, failure, etc..</returns>
        Friend Function GetItemFromCollection(ByVal oEmailGuid As Guid, ByRef oReturnedObject As PelvaVik) As LEAPFunctionResult
            Dim oComparisonEntry As DictionaryEntry
            GetItemFromCollection = LEAPFunctionResult.Failure
            Try
                For Each oComparisonEntry In EmailCollection
                    oReturnedObject = oComparisonEntry.Value
                    If oReturnedObject.DocumentGUID = oEmailGuid Then
                        GetItemFromCollection = LEAPFunctionResult.Success
                        Exit For
                    End If
                Next
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Function

        ''' <summary>
        ''' This function will return a LEAPTask item based on the current task selected.
        ''' </summary>
        Public Function GetItemFromCollection(ByVal oCurrentItem As Object, ByRef oReturnedLEAPTask As LEAPTask) As LEAPFunctionResult
            Dim oComparisonEntry As DictionaryEntry
            GetItemFromCollection = LEAPFunctionResult.Failure
            Try
                If IsNothing(oCurrentItem) Then
                    _logger.Debug("GetItemFromCollection() - oCurrentItem is nothing, could not retrieve task.")
                    Exit Try
                End If

                'it's possible that the itm may have already been deleted so test for it and if it is, log and don't do anything with it.
                If Not IsTaskItemIsStillAccessible(oCurrentItem) Then
                    _logger.Debug("GetItemFromCollection() - we cannot access oCurrentItem. It may already been disposed.")
                    Exit Try
                End If

                For Each oComparisonEntry In LEAPTaskCollection
                    ' As in the other lookups, the ByRef result is overwritten on each pass and is
                    ' only meaningful on Success. A task matches either as the same object
                    ' reference or by an equal TaskGUID read through a new LEAPTask wrapper.
                    oReturnedLEAPTask = oComparisonEntry.Value
                    If oCurrentItem Is oReturnedLEAPTask.TaskItem Then
                        GetItemFromCollection = LEAPFunctionResult.Success
                        Exit Try
                    End If

                    Dim currentLeapTask = New LEAPTask(oCurrentItem)
                    If currentLeapTask.TaskGUID = oReturnedLEAPTask.TaskGUID Then
                        GetItemFromCollection = LEAPFunctionResult.Success
                        Exit Try
                    End If
                Next
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Function

        Private Function IsTaskItemIsStillAccessible(ByVal oCurrentItem As Object) As Boolean
            Try
                'it's possible that the itm may have already been deleted so test for it and if it is, log and don't do anything with it.
                Dim sTest As String = oCurrentItem.Body
                Return True
            Catch objException As Exception
                _logger.Error(objException, Nothing)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' This function will return a LEAPTask item based on the current TaskItem selected.
        ''' </summary>
        ''' <param name="oCurrentItem">The current item.</param>
        ''' <param name="oReturnedLEAPTask">The located LEAP Task if found.</param>
        ''' <returns>The LEAP function result, success, failure, etc..</returns>
        Public Function GetItemFromSuperDiaryApiCollection(ByVal oCurrentItem As Object, ByRef oReturnedLEAPTask As SuperDiaryAPITask) As LEAPFunctionResult
            Dim oComparisonEntry As DictionaryEntry
            Dim oCurrentTaskItem = CType(oCurrentItem, Microsoft.Office.Interop.Outlook.TaskItem)
            ' The property is named by URL: the schema with a trailing slash, followed by the
            ' escaped property name.
            Dim urlKey As String = String.Concat(MakeURLFormat(My.Resources.Resources.SuperDiaryOutlookSchema), EscapePropertyName("SD_TodoGuid"))
            GetItemFromSuperDiaryApiCollection = LEAPFunctionResult.Failure

            Try
                Dim sSuperDiaryTodoGuid As String = GetProperty(oCurrentTaskItem, urlKey)
                ' A blank named property falls back to the open extension stored through the
                ' PropertyAccessor.
                If String.IsNullOrWhiteSpace(sSuperDiaryTodoGuid) Then
                    Dim openExtension = OutlookOpenExtensions.GetLeapPropertyAccessorOpenExtensions(oCurrentTaskItem.PropertyAccessor)

                    If openExtension IsNot Nothing Then sSuperDiaryTodoGuid = openExtension.TodoGuid
                End If
                If Not String.IsNullOrEmpty(sSuperDiaryTodoGuid) Then
                    For Each oComparisonEntry In SuperDiaryApiTaskCollection
                        oReturnedLEAPTask = oComparisonEntry.Value
                        If oComparisonEntry.Key.ToString = sSuperDiaryTodoGuid Then
                            GetItemFromSuperDiaryApiCollection = LEAPFunctionResult.Success
                            Exit For
                        End If
                    Next
                Else
                    Return LEAPFunctionResult.Failure
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
            Return GetItemFromSuperDiaryApiCollection
        End Function

        ''' <summary>
        ''' Get the common ps tasks property from the OE Model
        ''' </summary>
        ''' <param name="taskItem">Current task item.</param>
        ''' <param name="propertyName">UrlKey with property name.</param>
        ''' <returns>Common properties tasks value.</returns>
        Private Function GetProperty(taskItem As Microsoft.Office.Interop.Outlook.TaskItem, propertyName As String) As String
            Dim propertyValue As String
            Try
                ' Any failure, including a property that does not exist, gives an empty string.
                ' This sends the caller to its fallback.
                propertyValue = taskItem.PropertyAccessor.GetProperty(propertyName)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                propertyValue = String.Empty
            End Try
            Return propertyValue
        End Function

        ''' <summary>
        ''' Used for determining if a URL needs to end with a slash. See the Web Outlook for how to do it correctly.
        ''' </summary>
        ''' <param name="sURL">URL we are checking</param>
        ''' <returns>correct URL either ending with or without a slash.</returns>
        Private Function MakeURLFormat(ByVal sURL As String) As String
            ' "abc" becomes "abc/", and "abc/" is left as it is.
            Return sURL & IIf(sURL.EndsWith("/"), "", "/")
        End Function

        ''' <summary>
        ''' Make the passed in property name web safe
        ''' </summary>
        ''' <param name="sPropertyName">Message Id or Conversation Id</param>
        ''' <returns>Cleaned property name</returns>
        Private Function EscapePropertyName(ByVal sPropertyName As String) As String

            'remove white spaces 
            sPropertyName = Replace(sPropertyName, " ", "")

            'escape % characters
            sPropertyName = Replace(sPropertyName, "%", "%25")

            'escape double quote marks
            sPropertyName = Replace(sPropertyName, """", "%22")

            'escape single quote marks
            sPropertyName = Replace(sPropertyName, "'", "%27")

            Return sPropertyName

        End Function


        ''' <summary>
        ''' Disable any COMAddins that may interfere with the LEAP COM addin
        ''' </summary>
        Friend Sub UnloadConflictingAddins()
            For Each oCOMAddin In OutlookApplication.COMAddIns
                ' ProgIds are compared case-insensitively. Setting Connect to False disconnects
                ' that add-in.
                If UCase(oCOMAddin.ProgId) = UCase("LEAPOutlookAutomation.dsrOutlook") Then
                    oCOMAddin.Connect = False
                    _logger.Debug(String.Format("Unloaded Addin: {0} ({1})", oCOMAddin.ProgId, oCOMAddin.Description))
                ElseIf UCase(oCOMAddin.ProgId) = UCase("SalesforceForOutlook") Then
                    'salesforceforoutlook addin erroring out, attempt to suppress custom ui errors.
                    _logger.Debug("SuppressAddinCustomUIErrors for SalesforceForOutlook: " & SuppressAddinCustomUIErrors().ToString())
                End If

            Next
        End Sub

        Private Function SuppressAddinCustomUIErrors() As LEAPFunctionResult
            Dim outlookVersion As String = ""
            SuppressAddinCustomUIErrors = LEAPFunctionResult.Failure

            Try
                ' Only these three Office versions have a known registry key. Any other version
                ' returns Failure and writes nothing.
                Select Case My.AutomationSettings.HostApplication.OfficeVersion
                    Case MicrosoftOfficeVersions.Office2007
                        outlookVersion = "12.0"
                    Case MicrosoftOfficeVersions.Office2010
                        outlookVersion = "14.0"
                    Case MicrosoftOfficeVersions.Office2013
                        outlookVersion = "15.0"
                    Case Else
                        Exit Try
                End Select
                ' Registry.SetValue with a String writes a string value of "0" under the current
                ' user's hive.
                My.Computer.Registry.SetValue(String.Format("HKEY_CURRENT_USER\Software\Microsoft\Office\{0}\Common\General\", outlookVersion), "ReportAddinCustomUIErrors", "0")
                SuppressAddinCustomUIErrors = LEAPFunctionResult.Success
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        End Function


        ''' <summary>
        ''' Makes a copy of the email and converts any fields.
        ''' </summary>
        ''' <param name="pelvaVik">The LEAP email to convert its fields</param>
        ''' <returns>The LEAP function result, success, failure, etc..</returns>
        Public Function ConvertFieldsToText(ByRef pelvaVik As PelvaVik) As LEAPFunctionResult
            ConvertFieldsToText = LEAPFunctionResult.Failure
            Dim wordDoc As Microsoft.Office.Interop.Word.Document = Nothing
            Try
                wordDoc = pelvaVik.GetWordDocumentObject()
                For index As Integer = wordDoc.Fields.Count To 1 Step -1
                    ConvertFieldToText(wordDoc, wordDoc.Fields(index))
                Next
                ConvertFieldsToText = LEAPFunctionResult.Success
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                If Not IsNothing(wordDoc) Then
                    ' The Word document wrapper is released even when conversion fails part way.
                    ElriZa.Services.Utils.ComObjects.Release(wordDoc)
                    wordDoc = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' This function will convert a field to text
        ''' </summary>
        ''' <param name="field">The field to convert to text.</param>
        Private Sub ConvertFieldToText(ByVal document As Microsoft.Office.Interop.Word.Document, ByVal [field] As Microsoft.Office.Interop.Word.Field)
            Try
                Dim fieldText As String = [field]?.Result?.Text
                ' A field with no visible result is removed. Otherwise it is selected and its text
                ' is typed over it, which moves the application's selection.
                If String.IsNullOrWhiteSpace(fieldText) Then
                    [field].Delete()
                Else
                    [field].Select()
                    document.Application.Selection.TypeText(fieldText)
                End If
            Catch ex As Exception
                ' A field that cannot be converted is only logged as a warning, and the rest are
                ' still processed.
                _logger.Warning(ex, Nothing)
            End Try

        End Sub

        ''' <summary>
        ''' This function will collect the client name for the current email and append '<subject> - <clientname>'
        ''' </summary>
        ''' <returns>The reply all subject formatted. </returns>
        Public Function GetSubjectIncludingClientName(ByVal subject As String, ByVal clientName As String)
            Dim sTmp As String = subject
            Try
                sTmp = RTrim(sTmp)
                ' A subject already ending in "-" only gets a space and the client name. For
                ' example, "Offer -" becomes "Offer - Client". Otherwise " - " is added, so "Offer
                ' " becomes "Offer - Client".
                If sTmp.Length > 0 AndAlso sTmp.Last.ToString.Equals("-") Then
                    sTmp = String.Format("{0} {1}", RTrim(sTmp), clientName)
                Else
                    sTmp = String.Format("{0} {1} {2}", RTrim(sTmp), "-", clientName)
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
            Return sTmp
        End Function
    End Module
End Namespace
