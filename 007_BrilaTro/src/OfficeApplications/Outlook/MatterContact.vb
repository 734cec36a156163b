' Lets a user edit an Outlook appointment's attendees in one of three ways: Outlook's own
' select-names dialog limited to the matter's address list, a contact selection form, or an
' address book dialog from a UI facade service. Each way reads the appointment's required
' attendees, optional attendees and resources, writes the user's choices back to the same item and
' then resolves its recipients. After the Outlook dialog is confirmed, recipients found in the
' matter address list are removed and added again with their recipient type. The appointment is
' late-bound, so member calls on it are resolved at run time.
Imports BrilaTro.OfficeApplications.Outlook.Communication
Imports System.Windows.Forms
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Services
Imports ElriZa.Contracts.Documents
Imports ElriZa.Content.Contracts

Namespace OfficeApplications.Outlook
    Friend Module MatterContact

        ''' <summary>
        ''' Shared by the error handlers in this module, which log the exception before showing the
        ''' unexpected-error message.
        ''' </summary>
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("MatterContact")

        ''' <summary>
        '''     Address Lists
        '''     shows Outlook contact dialog
        '''     Summary Tab | Matter Situation | Matter Contact
        ''' </summary>
        ''' <param name="matterFileNumber"></param>
        ''' <param name="outlookAppointmentItem"></param>
        ''' <remarks></remarks>
        Public Sub ShowOutlookContactDialog(ByVal matterFileNumber As String, ByVal outlookAppointmentItem As Object, Optional ByVal bShowError As Boolean = True)

            ' Created before the Try so that Finally can release it, which means a failure here
            ' reaches the caller instead of the handler below.
            Dim oSelectNamesDlg As Object = OutlookApplication.Session.GetSelectNamesDialog()
            Dim oAddressBook As Object = Nothing

            Try
                ' The list is looked up by name, so file number 1234 opens the list named "Matter
                ' #1234". If no list is returned, the routine exits, and the message is shown only
                ' when bShowError is True.
                oAddressBook = OutlookApplication.Session.AddressLists(String.Format("{0}{1}", "Matter #", matterFileNumber))
                If (IsNothing(oAddressBook)) Then
                    If bShowError Then MsgBox(String.Format("Could not find an Address Book for matter {0}.", matterFileNumber), MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                    Return
                End If
                oSelectNamesDlg.SetDefaultDisplayMode(2)
                ' The dialog works on the appointment's own Recipients collection, so the user's
                ' picks are applied to the item directly.
                oSelectNamesDlg.Recipients = outlookAppointmentItem.Recipients

                oSelectNamesDlg.InitialAddressList = oAddressBook
                oSelectNamesDlg.ShowOnlyInitialAddressList = True

                ' Recipients are reprocessed only when Display returns True. Otherwise the
                ' dialog's changes are left as they are.
                If oSelectNamesDlg.Display = True Then
                    ProcessLEAPRecipients(outlookAppointmentItem, oAddressBook)
                End If

            Catch ex As Exception

                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            Finally
                ' Clears the references to the late-bound objects on every exit path, including
                ' the early Return.
                oSelectNamesDlg = Nothing
                oAddressBook = Nothing
            End Try
        End Sub

        ''' <summary>
        '''     LEAP Contacts
        '''     shows ResCom contact dialog
        '''     Summary Tab | Matter Situation | Matter Contacts
        ''' </summary>
        ''' <param name="matterContactOutlookItem"></param>
        ''' <remarks></remarks>
        Public Sub ShowLEAPContactDialog(ByVal matterContactOutlookItem As IMatterContactsOutlookItem,
                                         ByVal outlookAppointmentItem As Object)
            Try
                ' Using disposes the form even when the dialog is cancelled and the routine
                ' returns early.
                Using frm As New fSelectContacts
                    frm.oItem = matterContactOutlookItem

                    ' The form's To, Cc and Bcc boxes map to the appointment's required attendees,
                    ' optional attendees and resources, and the same mapping is used when writing
                    ' back.
                    frm.txtTo.Text = outlookAppointmentItem.RequiredAttendees
                    frm.txtCc.Text = outlookAppointmentItem.OptionalAttendees
                    frm.txtBcc.Text = outlookAppointmentItem.Resources

                    ' On cancel, the appointment keeps its original attendee strings.
                    If frm.ShowDialog() <> DialogResult.OK Then Return

                    outlookAppointmentItem.RequiredAttendees = frm.txtTo.Text
                    outlookAppointmentItem.OptionalAttendees = frm.txtCc.Text
                    outlookAppointmentItem.Resources = frm.txtBcc.Text

                    ' Turns the edited attendee text into resolved recipients.
                    outlookAppointmentItem.Recipients.ResolveAll()
                End Using

            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try
        End Sub

        Public Sub ShowAddressBookDialog(ByVal matterContactOutlookItem As IMatterContactsOutlookItem,
                                         ByVal outlookAppointmentItem As Object)
            Dim uiFacade As New ElriZa.Robin.Facade.UIApplicationFacadeService
            Dim ab As ElriZa.Robin.AddressBook.AddressBookOutput = Nothing

            ' The matter is identified to the address book by its GUID as a string.
            Dim abi As New ElriZa.Robin.AddressBook.AddressBookInput With
                          {
                            .MatterId = matterContactOutlookItem.MatterGUID.ToString,
                            .WindowTitle = My.AutomationSettings.ApplicationName,
                            .WindowIcon = My.AutomationSettings.ApplicationIcon,
                            .To = outlookAppointmentItem.RequiredAttendees, 'Pass in the To CC and BCC values from the blank invite
                            .CC = outlookAppointmentItem.OptionalAttendees,
                            .BCC = outlookAppointmentItem.Resources
                          }

            ab = uiFacade.ShowAddressBookDialog(abi)

            ' A Nothing result is treated as a cancel, so the appointment is left untouched. This
            ' routine has no handler of its own, so errors reach the caller.
            If ab IsNot Nothing Then
                outlookAppointmentItem.RequiredAttendees = ab.To
                outlookAppointmentItem.OptionalAttendees = ab.CC
                outlookAppointmentItem.Resources = ab.BCC
                outlookAppointmentItem.Recipients.ResolveAll()
            End If
        End Sub

        ''' <summary>
        ''' oAddressBook is passed ByRef but is never reassigned here.
        ''' </summary>
        Private Sub ProcessLEAPRecipients(ByVal outlookAppointmentItem As Object, ByRef oAddressBook As Object)

            '' Declare variables
            Dim aryLEAPRecipient As List(Of LEAPRecipient) = New List(Of LEAPRecipient)
            Dim oOutlookRecipient As Object = Nothing
            Dim oLEAPRecipient As LEAPRecipient
            Dim i, j

            Try
                ' For all the recipients that were entered
                For j = outlookAppointmentItem.Recipients.Count To 1 Step -1

                    ' Get the recipient
                    oOutlookRecipient = outlookAppointmentItem.Recipients.Item(j)

                    ' Loop through the names in the address book
                    For i = 1 To oAddressBook.AddressEntries.Count

                        ' Both addresses are lowercased, so a match ignores case.
                        Dim temp = LCase(oOutlookRecipient.Address.ToString())

                        ' If the recipient is in the address book
                        If temp = LCase(oAddressBook.AddressEntries(i).Address.ToString) Then

                            ' Add the recipient
                            aryLEAPRecipient.Add(New LEAPRecipient(oOutlookRecipient))
                            outlookAppointmentItem.Recipients.Remove(j)
                            ' Stops at the first matching entry so that each recipient is removed
                            ' and collected only once.
                            Exit For

                        End If

                    Next i

                    oOutlookRecipient = Nothing

                Next j

                ' Find the leap recipients and add them to outlook
                For Each oLEAPRecipient In aryLEAPRecipient

                    ' The list was filled in descending index order, so matches found at positions
                    ' 1 and 3 are added back as 3, then 1.
                    oOutlookRecipient = outlookAppointmentItem.Recipients.Add(oLEAPRecipient.Address)
                    oOutlookRecipient.Type = oLEAPRecipient.Type
                    oOutlookRecipient = Nothing

                Next

                ' MeetingStatus is set to 1 only when more than one recipient remains. With a
                ' single recipient, it is left unchanged.
                If outlookAppointmentItem.Recipients.Count > 1 Then
                    outlookAppointmentItem.MeetingStatus = 1
                End If

                outlookAppointmentItem.Recipients.ResolveAll()

            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)

            End Try

        End Sub

    End Module
End Namespace
