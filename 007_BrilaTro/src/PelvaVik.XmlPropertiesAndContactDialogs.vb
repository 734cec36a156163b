Imports System.IO
Imports HtmlAgilityPack
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Robin.AddressBook
Imports ElriZa.Robin.Facade
Imports BrilaTro.Tools
Imports BrilaTro.OfficeApplications.Outlook

Partial Public Class PelvaVik
    Implements IDisposable, IMatterContactsOutlookItem

#Region "Constants"

#Region "Declarations"

#End Region

#End Region

#Region "Functions"

    Private Function SetMailItemPropertiesFromXML _
        (ByVal oXML As System.Xml.Linq.XElement,
         ByRef oBody As Object) As LEAPFunctionResult

        ' Stays Failure unless every step completes. Exceptions are logged and shown, not
        ' rethrown.
        Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Dim sTo As String = String.Empty
        Dim sCC As String = String.Empty
        Dim sBCC As String = String.Empty

        Try

            With MailItem

                ' Drafts keep their existing recipients. Only non-draft messages take To, Cc and
                ' Bcc from the XML.
                If Not oXML.<IsDraft>.Value.ToBoolean Then
                    sTo = oXML.<EmailInformation>.<To>.Value
                    sCC = oXML.<EmailInformation>.<Cc>.Value
                    sBCC = oXML.<EmailInformation>.<Bcc>.Value

                    .To = sTo
                    .Cc = sCC
                    .Bcc = sBCC
                End If

                'Check for the sender address
                If Not String.IsNullOrEmpty(oXML.<EmailInformation>.<From>.Value) Then
                    ' The From address is matched case-insensitively against each account's SMTP
                    ' address. If none matches, the sending account is left as it was.
                    For Each oAccount In Outlook.OutlookApplication.Session.Accounts
                        If UCase(oAccount.SmtpAddress) = UCase(oXML.<EmailInformation>.<From>.Value) Then
                            'Got it, use it
                            .SendUsingAccount = oAccount
                            Exit For
                        End If
                    Next
                End If

                'Forcibly resolve recipients for BCC?
                If Not String.IsNullOrEmpty(sTo) _
                    OrElse Not String.IsNullOrEmpty(sCC) _
                    OrElse Not String.IsNullOrEmpty(sBCC) Then
                    ' Resolution is skipped when all three recipient strings are empty.
                    .Recipients.ResolveAll()
                End If

                If Not String.IsNullOrEmpty(oXML.<EmailInformation>.<Importance>.Value) Then
                    .Importance = oXML.<EmailInformation>.<Importance>.Value
                End If

                ' Display happens before any of the body assignments below.
                If AutoSend = False Then
                    .Display()
                End If

                ' The draft body is set only when a body was passed.
                If Not IsNothing(oBody) And oXML.<IsDraft>.Value.ToBoolean Then
                    MailItem.HTMLBody = oBody
                End If

                ' Precedents always take the passed body, and that assignment repeats the draft
                ' one when both apply.
                If IsPrecedent Then
                    MailItem.HTMLBody = oBody
                End If

                If UCase(oXML.<Action>.Value) = UCase(Toolbox.ReturnEnumDescription(ElriZaActions.CreateEmailNoFocus)) Then
                    'We need to save the body, otherwise changes will not, well be saved.
                    MailItem.HTMLBody = oBody
                End If

            End With

            oResult = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oResult

    End Function

    Private Function SetInternalPropertiesFromXML _
        (ByRef oXML As System.Xml.Linq.XElement,
         ByRef oPrecedentPath As FileInfo) As LEAPFunctionResult

        Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try

            ' True only when the action parses to ViewPrecedent.
            InViewMode = Toolbox.ReturnEnum(GetType(ElriZaActions), oXML.<Action>.Value) = ElriZaActions.ViewPrecedent

            'Used to Synchronize the Email from the Listener
            If oXML.<Code_Document>.Value.ToGUID <> Guid.Empty Then
                DocumentGUID = oXML.<Code_Document>.Value.ToGUID
            End If

            'Check if the email is External
            FrontEndExternalMessage = oXML.<External_Email>.Value.ToBoolean

            'User has selected to Force Rename if Precedent already exists
            ForceRenameDocument = oXML.<ForceRename>.Value.ToBoolean

            'Used to determine if the email is a Precedent
            IsPrecedent = oXML.<Precedent>.Value.ToBoolean

            'Checks if the email has been disabled to bring in default fields for Precedent
            If String.IsNullOrEmpty(oXML.<Allow_Default_Fields>.Value) Then
                ' A missing or empty flag means default fields are allowed.
                AllowDefaultFields = True
            Else
                AllowDefaultFields = oXML.<Allow_Default_Fields>.Value.ToBoolean
            End If

            'If the selected precedent has a merge file then we get the Path and filename here
            MergeFilePath = oXML.<Merge_File_Path>.Value.ToFileInfoObject

            'This gives the name for the precedent entered at the FrontEnd
            Name = oXML.<Name>.Value

            'Initially gets the path to Precedent folder and later replaces it with the actual matter path
            PrecedentPath = oPrecedentPath

            'Check if the User clicks on Update the existing precedent after the Warning Pop-up in Front end
            UpdateWarning = oXML.<Update_Warning>.Value.ToBoolean

            'Check if the Email should Automatically be sent
            AutoSend = oXML.<Auto_Send_Email>.Value.ToBoolean

            'Check whether the Email is saved in the FrontEnd or not
            NotSavedToFrontEnd = oXML.<SaveToFrontEnd>.Value.ToBoolean

            'Callback property is to be assigned to the email.
            If Not IsNothing(oXML.<CallBack>.FirstOrDefault) Then
                ' Without a CallBack element, any earlier callback is kept.
                CallBack = oXML.<CallBack>.FirstOrDefault
            End If

            'Used to create Embedded Precedent
            IsPrecedent = IsPrecedent OrElse (UCase(oXML.<Action>.Value) = UCase(Toolbox.ReturnEnumDescription(ElriZaActions.EditPrecedent)))

            ' The file number is read from any depth of the XML. A malformed MatterId makes New
            ' Guid throw, so the function returns Failure.
            If Not String.IsNullOrEmpty(oXML.<MatterId>.Value) Then
                SetActualMatterBasedDetail(oXML...<FileNumber>.Value,
                                           New Guid(oXML.<MatterId>.Value),
                                           "",
                                           False,
                                           False)
            Else
                IsCardBased = True
            End If

            'Check if the Email has is a Mailing
            If oXML.<Mailings>.Value.ToBoolean Then
                ' Only ever sets IsMailing to True here. A false flag does not clear an earlier
                ' value.
                IsMailing = True
            End If

            IsTimeTrackerOverridden = oXML.<TimeTrackerOverride>.Value.ToBoolean

            oResult = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oResult

    End Function

    Private Sub ShowLEAPContactDialog(ByVal calledOnNonUIthread As Boolean)
        Try
            Dim uIApplicationFacade = New UIApplicationFacadeService()
            Dim addressBookInput As New AddressBookInput() With {
                .MatterId = MatterGUID.ToString
            }

            addressBookInput.WindowTitle = My.AutomationSettings.ApplicationName
            addressBookInput.WindowIcon = My.AutomationSettings.ApplicationIcon
            addressBookInput.To = MailItem.To
            addressBookInput.CC = MailItem.CC
            addressBookInput.BCC = MailItem.BCC

            Dim addressBookOutput As AddressBookOutput = Nothing

            ' Invoke runs the dialog synchronously on the dispatcher thread, so addressBookOutput
            ' is set before the check below.
            If calledOnNonUIthread Then
                Outlook.Dispatcher.Invoke(Sub() addressBookOutput = uIApplicationFacade.ShowAddressBookDialog(addressBookInput))
            Else
                addressBookOutput = uIApplicationFacade.ShowAddressBookDialog(addressBookInput)
            End If

            ' Recipients are only replaced when the dialog returns output. Errors here are logged
            ' without showing a message.
            If Not addressBookOutput Is Nothing Then
                MailItem.To = addressBookOutput.To
                MailItem.CC = addressBookOutput.Cc
                MailItem.BCC = addressBookOutput.Bcc
                MailItem.Recipients.ResolveAll()
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    Private Sub SendMessageToLEAP(ByVal oSendType As PelvaVik.EmailSendType,
                                  ByVal oPreviousMatterGUID As Guid,
                                  ByVal oTargetFolder As Object,
                                  Optional ByVal reSendCount As Integer = 0,
                                  Optional ByVal recordAutotime As Boolean = True)

        ' Captured before the try so the retry can reapply the same matter file number and GUID to
        ' the replacement mail item.
        Dim sMatterFileNumber As String = MatterFileNumber
        Dim oMatterGUID As Guid = MatterGUID

        Try

            ' The item is saved before the sent checks and before the XML is built.
            TrySaveMailItem(m_oMailItem)

            If oSendType = EmailSendType.Sent Then
                'Dont synch sent emails if 'Sent' property is set to FALSE (ie : Deleted Items)
                'This is the key in File Into FrontEnd from Deleted Items problem; moving a sent email from the sent items
                'Pop - does not trigger the move event, but this code is retriggered somehow from the Events, and at this point,
                'Sent was changed to FALSE, hence the stack below. So, why bother sending the email when a) the user hasnt sent it
                'and b) its being fileinto from Deleted/Other folder outside of the Sent folder ?
                If MailItem.Sent = False Then Exit Sub

                ' When moving assigned email is enabled, the folder names are compared
                ' case-insensitively. An item not in the target folder is not filed.
                If My.OutlookSettings.MoveAssignedEmail AndAlso UCase(MailItem.Parent.Name) <> UCase(oTargetFolder.Name) Then
                    'Beta lock to ensure we do not update what is not supposed to be updated.
                    Exit Sub
                End If
            End If

            BrilaTro.OfficeApplications.Outlook.OutlookLeapMarkup.SendPelvaVikXML(Me,
                                                                                               oSendType,
                                                                                               oPreviousMatterGUID,
                                                                                               recordAutotime)

        Catch ex As Exception
            ' The retry only fires on this exact Outlook message text. Any other exception, or a
            ' differently worded one, is wrapped and rethrown at once.
            If ex.Message = "The operation cannot be performed because the message has been changed." Then
                reSendCount += 1

                ' The count is incremented before this check, so at most 49 recursive retries run
                ' before the error is raised. Each retry swaps in the Explorer copy of the item
                ' and always records autotime, whatever the caller passed.
                If reSendCount < 50 Then
                    _logger.Debug(String.Format("SendMessageToLEAP: The operation cannot be performed because the message has been changed., Resend Count : {0}", reSendCount))
                    GetNewMailItemFromExplorer(sMatterFileNumber, oMatterGUID)
                    SendMessageToLEAP(oSendType, oPreviousMatterGUID, oTargetFolder, reSendCount, True)
                Else
                    Throw New BrilaTroException("There was an issue saving email to matter. If error persists, please restart outlook and try again.", ex)
                End If

            Else
                Throw New BrilaTroException(ex.Message, ex)

            End If
        End Try
    End Sub

    Private Sub GetNewMailItemFromExplorer(ByVal sMatterFileNumber As String,
                               ByVal oMatterGUID As Guid)

        Try
            'Find the equivalent mail object in the Explorer and assign it to 'this' object instead to be safe.
            'This is a bug in Outlook itself, which, inexplicably syncs MailItem of Inspector objects.
            For Each oMailItem In Outlook.OutlookApplication.ActiveExplorer.Selection

                ' Items are matched by EntryID. If the item is not in the current selection,
                ' m_oMailItem stays unchanged and the retry reuses the same item.
                If oMailItem.EntryId = MailItem.EntryID Then
                    m_oMailItem = oMailItem

                    SetInternalMatterDetail(sMatterFileNumber, oMatterGUID)
                    Exit For
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the object when identified in the collection
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReplaceObjectWithinCollection()

        Try
            Outlook.SetOpenedPelvaVikMatterDetails(DocumentGUID, MatterFileNumber, MatterGUID)

            ' Matter details are pushed for DocumentGUID even when it is not in the collection.
            ' The entry is only replaced when it already exists, so it then points at this
            ' instance.
            If Not Outlook.EmailCollection.ContainsKey(DocumentGUID) Then Exit Sub
            Outlook.EmailCollection.Remove(DocumentGUID)
            Outlook.EmailCollection.Add(DocumentGUID, Me)
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Private Sub ShowOutlookContactDialog(Optional ByVal bShowError As Boolean = True)

        Dim oSelectNamesDialog = Outlook.OutlookApplication.Session.GetSelectNamesDialog()
        Dim oAddressList As Object = Nothing

        Try
            ' The address list is looked up by name, e.g. file number 1234 gives "Matter #1234".
            oAddressList = Outlook.OutlookApplication.Session.
                AddressLists(String.Format("{0}{1}", "Matter #", MatterFileNumber))

            ' Passing bShowError False suppresses the message when no matter list is found.
            If IsNothing(oAddressList) Then
                If bShowError Then
                    MsgBox(String.Format("Could not find an Address Book for matter {0}.", MatterFileNumber.ToString),
                           MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground,
                           My.AutomationSettings.ApplicationName)
                End If
            Else
                'If 'Clear recipients at display' is enabled (Outlook Setting) then the recipient list will be cleared each
                'time the dialog is displayed. 
                'This is determined by the caller as we should not do this if someone has opted to add to the list (new option).
                oSelectNamesDialog.Recipients = MailItem.Recipients
                oSelectNamesDialog.InitialAddressList = oAddressList
                ' Restricts the dialog to the matter's address list.
                oSelectNamesDialog.ShowOnlyInitialAddressList = True

                ' Display returns True only when the user confirms, so recipients are processed
                ' only then.
                If oSelectNamesDialog.Display = True Then
                    ProcessLEAPRecipients(oAddressList)
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' The COM references are dropped even when an error occurs.
            oSelectNamesDialog = Nothing
            oAddressList = Nothing
        End Try

    End Sub

#End Region

End Class
