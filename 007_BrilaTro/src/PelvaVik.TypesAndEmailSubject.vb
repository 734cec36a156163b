' Fills in the subject of an Outlook mail item from an XML instruction document and declares enums
' for the mailbox folder, send direction and body format. A subject is written only while the
' item's subject is still empty. A leaf Subject element is copied as is. When Subject has
' children, the first To recipient picks the subject: a calc field evaluated through the WebSocket
' calc service, or the Client or Other child. Failures are logged and shown to the user instead of
' being thrown.
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.Utils
Imports ValbeLio.Api.Model
Imports Microsoft.Office.Interop
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class PelvaVik
    Implements IDisposable, IMatterContactsOutlookItem

    Public Enum LEAPMailboxType
        Unknown
        Received ' Indicates an e-mail message is in the Inbox folder.
        Sent ' Indicates an e-mail message is in the Sent Items folder.
        Draft ' Indicates an e-mail message is in the Drafts folder.
    End Enum
    Public Enum EmailSendType
        Unknown
        Sent
        Received
        Draft
    End Enum
    ''' <summary>
    ''' The numbers match Outlook's OlBodyFormat values, so they can be compared with a mail item's
    ''' BodyFormat.
    ''' </summary>
    Private Enum PelvaVikFormat

        FormatUnspecified = 0                  ' The format for the e-mail message is not specified.
        FormatPlain = 1                        ' Indicates that the e-mail message is in plain text format.
        FormatHTML = 2                         ' Indicates that the e-mail message is in HTML format.
        FormatRichText = 3

    End Enum
    Public Delegate Sub MatterDetailsChangedEventHandler(ByVal oMailItem As Object)
    Private Async Function SetEmailSubjectAsync(oXML As XElement) As System.Threading.Tasks.Task
        Try
            ' Any subject already present, whether typed or set earlier, is kept, so this can run
            ' again without overwriting it.
            Dim bGetSubject As Boolean = True

            'If Subject already exists do not set it 
            If (String.IsNullOrEmpty(MailItem.Subject) = False) Then
                bGetSubject = False
            End If

            If bGetSubject Then
                ' With no Subject element under EmailInformation, the subject is left empty.
                If IsNothing(oXML.Elements("EmailInformation").Elements("Subject").FirstOrDefault) = False Then
                    ' A Subject element with no child elements is used verbatim; one with children
                    ' (Client, Other) is resolved below.
                    If oXML.Elements("EmailInformation").Elements("Subject").First.HasElements = False Then
                        MailItem.Subject = oXML.Elements("EmailInformation").Elements("Subject").Value
                    Else

                        Dim recipients As Microsoft.Office.Interop.Outlook.Recipients = CType(MailItem.Recipients, Microsoft.Office.Interop.Outlook.Recipients)

                        ' Type 1 is Outlook's olTo, so only the first To recipient is treated as
                        ' the client, and CC and BCC are ignored.
                        Dim clientRecipient = recipients.Cast(Of Microsoft.Office.Interop.Outlook.Recipient)().Where(
                                Function(recipient As Outlook.Recipient) recipient.Type = 1).Select(Function(recipient As Outlook.Recipient) recipient).FirstOrDefault()


                        If Not clientRecipient Is Nothing Then
                            ' If XML has client information, add this first then the subscript if applicable
                            Dim contacts = Await DI.ServiceLocator.Resolve(Of ILeapContactsService).GetMatterEmailContacts(oXML.Element("MatterId").Value)
                            ' Both addresses are lower-cased, so the match ignores case, and
                            ' contacts with no email are skipped.
                            Dim clientContact = contacts.Where(Function(c) c.Email IsNot Nothing AndAlso
                                c.Email.ToLower() = clientRecipient.Address.ToLower()).
                                  Select(Function(c) c).FirstOrDefault()

                            Dim defaultFileId As String = Nothing
                            If (clientContact IsNot Nothing) Then
                                ' Joins the contact's TableId and DisplaySequence with a
                                ' semicolon, e.g. "A" and "3" give "A;3", which the calc session
                                ' uses as its default file.
                                defaultFileId = clientContact.TableId + ";" + clientContact.DisplaySequence
                            End If

                            ' Value on an element sequence returns the first element's value or
                            ' Nothing, so the calc path needs both SubjectCalcTableId and
                            ' SubjectCalcFieldId under CallBack.
                            If (oXML.Elements("CallBack").Elements("SubjectCalcTableId").Value IsNot Nothing) AndAlso
                                (oXML.Elements("CallBack").Elements("SubjectCalcFieldId").Value IsNot Nothing) Then
                                ' The calc call has its own handler, so a failure here leaves the
                                ' subject empty but the debug rewrite below still runs.
                                Try
                                    Dim calcService = DI.ServiceLocator.Resolve(Of LocalCalcServiceFactory).Resolve(CommunicationServiceType.WebSocket)
                                    ' A missing LEAPAuthToken node yields the empty default.
                                    Dim token = Tools.XML.XML.ReturnValueFromNode(oXML, "LEAPAuthToken", "")
                                    ' Always evaluates the first file and first instance of the
                                    ' field.
                                    Dim fieldDefinition = New FieldDefinition() With
                                        {
                                            .TableId = oXML.Elements("CallBack").Elements("SubjectCalcTableId").Value,
                                            .FieldId = oXML.Elements("CallBack").Elements("SubjectCalcFieldId").Value,
                                            .FileOrder = 1,
                                            .Instance = 1
                                        }
                                    Dim sessionContext = New SessionContext() With
                                        {
                                            .SessionId = oXML.Elements("CallBack").Elements("CalcSessionId").Value,
                                            .DefaultFileId = defaultFileId
                                        }
                                    ' No function values are passed to the evaluation.
                                    Dim calcFieldFunctionValues = New JObject()

                                    Dim result = Await calcService.EvaluateField(token, fieldDefinition, sessionContext, calcFieldFunctionValues)
                                    ' On a calc error the whole response is logged as JSON and the
                                    ' subject stays empty.
                                    If (result.Error IsNot Nothing) Then
                                        _logger.ForContext("Calc Response", JsonConvert.SerializeObject(result)).
                                                Error("Error evaluating field.")
                                    Else
                                        MailItem.Subject = result.Result.ToString()
                                    End If
                                Catch exC As Exception
                                    _logger.Error(exC, Nothing)
                                    ErrorHandlerUtils.ShowUnexpectedError(exC, My.AutomationSettings.ApplicationName, "")
                                End Try
                            Else

                                ' The Client text is used only when the matched contact comes from
                                ' the client table; an unmatched recipient or any other table
                                ' falls back to Other.
                                If (clientContact IsNot Nothing) AndAlso (clientContact.TableId = ElriZa.Services.RenraRia.ContentConstants.ClientTableId) Then
                                    MailItem.Subject = oXML.Elements("EmailInformation").Elements("Subject").Elements("Client").Value
                                Else
                                    MailItem.Subject = oXML.Elements("EmailInformation").Elements("Subject").Elements("Other").Value
                                End If

                            End If
                        Else
                            ' If XML does not have client information take subscript
                            MailItem.Subject = oXML.Elements("EmailInformation").Elements("Subject").Elements("Other").Value
                        End If
                        ' In debug mode the chosen subject is passed through GetEmailSubject, but
                        ' only on the child-element path and not for a plain-text subject.
                        If My.Debug.Debug.InDebugMode Then
                            MailItem.Subject = My.Debug.Debug.GetEmailSubject(CStr(MailItem.Subject))
                        End If
                    End If

                End If
            End If

        Catch ex As Exception
            ' Errors are not rethrown, so an awaiting caller always sees the task complete.
            _logger.Error(ex, Nothing)

            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Function
End Class
