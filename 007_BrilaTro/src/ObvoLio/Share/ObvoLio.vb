' Shares matter documents through ObvoLio from Outlook mail items and appointments. Availability
' and the website address come from the DNSConfig.xml record for the user's server type. Sharing
' asks the share service resolved in Sub New to put placeholder links into a body, and later to
' turn those placeholders into links for the item's recipients. ShareObvoLioLink stores the
' document ids on a PelvaVik, and UpdateShareRecipients posts them with new recipients straight to
' the integrator API. Mail bodies are written back through HTMLBody and the Word editor with the
' signature appended, and the remaining functions build combined PDFs and upload them to the docs
' API.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports BrilaTro.Extensions
Imports BrilaTro.Modules
Imports BrilaTro.Tools
Imports ElriZa.Services
Imports ElriZa.Services.Communication
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Model
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Newtonsoft.Json
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ObvoLio.Share
Public Module ObvoLio

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("ObvoLio")

    ''' <summary>
    ''' Set once in Sub New and Nothing if resolution failed; each placeholder method checks it
    ''' before use and throws ObvoLioException when it is missing.
    ''' </summary>
    Private ReadOnly _obvoLioShareService As IObvoLioShareService
    ''' <summary>
    ''' Passed to ApplyDefaultRequestHeaders on every HTTP request in this module; nothing here
    ''' checks it for Nothing.
    ''' </summary>
    Private ReadOnly _tokenService As ITokenService

    ''' <summary>
    ''' PostShareMessage compares these, ignoring case, with the first word of a recipient name
    ''' after trailing dots are trimmed, so "dr." and "DR" both match and that word is dropped
    ''' before the name is split. The list is public and mutable, so entries added elsewhere apply
    ''' to the next share.
    ''' </summary>
    Public Salutations As IList(Of String) = New List(Of String) From {
            "Mr",
            "Mrs",
            "Miss",
            "Sir",
            "Sire",
            "Lord",
            "Madam",
            "Dame",
            "Lady",
            "Dr",
            "Doctor",
            "Prof",
            "Professor",
            "Master",
            "Messrs",
            "Mesdames"
        }

    ''' <summary>
    ''' A module's Sub New runs once, on first use. If resolving fails, both services stay Nothing,
    ''' and every later sharing call throws ObvoLioException.
    ''' </summary>
    Sub New()
        Try
            _obvoLioShareService = ServiceLocator.Resolve(Of IObvoLioShareService)()
            _tokenService = ServiceLocator.Resolve(Of ITokenService)()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Guid.Empty unless the firm info XML loads and its root Id attribute passes IsGUID;
    ''' in that case the parsed GUID is returned.
    ''' </summary>
    Private ReadOnly Property InstalledFirmGuid As Guid

        Get
            Dim oFirmGUID As Guid = Guid.Empty
            Dim FirmInfo As XElement = Nothing
            If (XML.XML.LoadXMLFile(FirmInfo, My.FilePaths.FilePaths.FirmInfoXML.FullName, False, 5, True) = LEAPFunctionResult.Success) Then
                Dim sFirmGUID As String = FirmInfo.@Id.ToString()
                If (sFirmGUID.IsGUID()) Then
                    oFirmGUID = New Guid(sFirmGUID)
                End If
            End If
            Return oFirmGUID
        End Get

    End Property

    ''' <summary>
    ''' Returns True only when DNSConfig.xml loads, holds a record whose ServerType child equals the
    ''' user's server description, and that record's first MatterDoxAPI element has a non-empty
    ''' value. Any exception is logged and gives False.
    ''' </summary>
    Public Function IsObvoLioAvailable() As Boolean
        Dim blnObvoLioAvailable As Boolean = False
        Dim objXML_DNSConfig As XElement = Nothing
        Dim objDNSConfigAutomation As XElement = Nothing

        Try
            ' This is the enum's description text, the same key GetObvoLioWebsiteUrl uses, so both
            ' functions read the same record.
            Dim serverType = Toolbox.ReturnEnumDescription(My.UserInformation.UserInformation.UserServer)

            If XML.XML.LoadXMLFile(objXML_DNSConfig, My.FilePaths.FilePaths.DNSConfigXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then
                Exit Try
            End If

            ' FirstOrDefault takes the first matching top-level record, so any later record with
            ' the same ServerType is ignored.
            objDNSConfigAutomation = (From oRecord In objXML_DNSConfig.Elements() Where oRecord.<ServerType>.Value = serverType).FirstOrDefault()

            If objDNSConfigAutomation Is Nothing Then
                _logger.Debug($"Failed to find ""{serverType}"" environment in DNSConfig.xml")
                Exit Try
            Else
                _logger.Debug($"""{serverType}"" environment found containing {objDNSConfigAutomation.Elements("MatterDoxAPI").Count} MatterDoxAPI elements")
            End If

            ' Any() guards the Element call, which would return Nothing. Only the first
            ' MatterDoxAPI element is tested, so a later non-empty one does not make the feature
            ' available.
            If objDNSConfigAutomation.Elements("MatterDoxAPI").Any() AndAlso Not String.IsNullOrEmpty(objDNSConfigAutomation.Element("MatterDoxAPI").Value) Then
                blnObvoLioAvailable = True
                _logger.Debug($"MatterDoxAPI element found with value {objDNSConfigAutomation.Element("MatterDoxAPI").Value}")
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        Finally
            objXML_DNSConfig = Nothing
            objDNSConfigAutomation = Nothing
        End Try

        Return blnObvoLioAvailable
    End Function

    ''' <summary>
    ''' Uses the same record lookup as IsObvoLioAvailable but reads ObvoLioWebSite; exceptions are
    ''' logged and also give Nothing.
    ''' </summary>
    Public Function GetObvoLioWebsiteUrl() As String

        Dim obvoLioWebsiteUrl As String = Nothing
        Dim objXML_DNSConfig As XElement = Nothing
        Dim objDNSConfigAutomation As XElement = Nothing

        Try
            Dim serverType = Toolbox.ReturnEnumDescription(My.UserInformation.UserInformation.UserServer)

            If XML.XML.LoadXMLFile(objXML_DNSConfig, My.FilePaths.FilePaths.DNSConfigXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then
                Exit Try
            End If

            objDNSConfigAutomation = (From oRecord In objXML_DNSConfig.Elements() Where oRecord.<ServerType>.Value = serverType).FirstOrDefault()

            If objDNSConfigAutomation Is Nothing Then
                Exit Try
            End If

            ' Returns Nothing when the file, the matching record or a non-empty ObvoLioWebSite
            ' value is missing.
            If objDNSConfigAutomation.Elements("ObvoLioWebSite").Any() AndAlso Not String.IsNullOrEmpty(objDNSConfigAutomation.Element("ObvoLioWebSite").Value) Then
                obvoLioWebsiteUrl = objDNSConfigAutomation.Element("ObvoLioWebSite").Value
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        Finally
            objXML_DNSConfig = Nothing
            objDNSConfigAutomation = Nothing
        End Try

        Return obvoLioWebsiteUrl
    End Function

    ''' <summary>
    ''' Records the mail's current recipients, has the share service insert placeholder links into
    ''' the HTML body, and stores the document ids for later recipient updates. On failure a message
    ''' box appears only when the mail has recipients; an exception also shows the unexpected-error
    ''' dialog first, so the user then sees both.
    ''' </summary>
    Public Sub ShareObvoLioLink(ByRef pelvaVik As PelvaVik, shareData As ObvoLioShareData)

        Dim functionReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' Recipients are matched by Address, so one already recorded by an earlier share is
            ' not added again and the list only grows.
            For Each outlookRecipient As Outlook.Recipient In pelvaVik.MailItem.Recipients
                If Not pelvaVik.ObvoLioShareRecipients.Any(Function(sharedRecipient) sharedRecipient.Address = outlookRecipient.Address) Then
                    pelvaVik.ObvoLioShareRecipients.Add(outlookRecipient)
                End If
            Next

            ' The plural "s" appears only for more than one record: one record shows "Creating
            ' ObvoLio Link...", three show "Creating ObvoLio Links...".
            StatusForm.StatusFormAddMessage($"Creating ObvoLio Link{CStr(IIf(shareData.DocumentRecords IsNot Nothing AndAlso shareData.DocumentRecords.Count > 1, "s", String.Empty))}...")

            ' ObvoLioIds becomes Nothing when there are no document records.
            ' UpdateShareRecipients then exits without posting.
            pelvaVik.ObvoLioIds = shareData.DocumentRecords?.Select(Function([record]) Convert.ToString([record].Elements("RecordId").Value)).ToList()

            ' False here and True in the appointment overload. A missing share service throws, and
            ' the outer Catch handles it.
            Dim strShareLink As String = CreateSharePlaceHolderLinks(shareData.DocumentRecords, pelvaVik.MailItem.HTMLBody, shareData.ObvoLioDocumentAccessType, shareData.ConvertOption, False)

            ' A blank result leaves the body as it was and keeps the Failure result, which
            ' triggers the message below.
            If Not String.IsNullOrWhiteSpace(strShareLink) Then
                pelvaVik.MailItem.HTMLBody = strShareLink
                functionReturnValue = LEAPFunctionResult.Success
            End If

            StatusForm.StatusFormRemoveLastMessage()
            Try
                ' Event sending has its own Try, so a failure there is only logged and does not
                ' turn a completed share into Failure.
                Extension.SendEventUsingSourceToGoogle("Outlook_ObvoLioShare", pelvaVik.Source)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
        End Try

        If functionReturnValue = LEAPFunctionResult.Failure Then
            If pelvaVik.MailItem.Recipients.Count <> 0 Then
                MsgBox($"Something went wrong with sharing your document! Please contact {[Public].PublicInformation.ApplicationName} support and quote ObvoLio.", MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the mail overload, but reads the body with InsertAttachment.GetHTMLBody, writes it
    ''' with OutlookAppointment.SetBody, and passes True for includingSharedDocuments. Unlike the
    ''' mail overload, it does not store ObvoLioIds, so nothing here prepares a later
    ''' UpdateShareRecipients call.
    ''' </summary>
    Public Sub ShareObvoLioLink(ByRef appointment As AppointmentBase, shareData As ObvoLioShareData)
        Dim functionReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' An AppointmentItem that is not an Outlook.AppointmentItem makes this cast throw, and
            ' the outer Catch reports it.
            Dim outlookAppointment As Outlook.AppointmentItem = CType(appointment.AppointmentItem, Outlook.AppointmentItem)
            For Each outlookRecipient As Outlook.Recipient In outlookAppointment.Recipients
                If Not appointment.ObvoLioShareRecipients.Any(Function(sharedRecipient) sharedRecipient.Address = outlookRecipient.Address) Then
                    appointment.ObvoLioShareRecipients.Add(outlookRecipient)
                End If
            Next

            StatusForm.StatusFormShow($"Creating ObvoLio Link{CStr(IIf(shareData.DocumentRecords IsNot Nothing AndAlso shareData.DocumentRecords.Count > 1, "s", String.Empty))}...")

            Dim strHTMLBody = InsertAttachment.GetHTMLBody(outlookAppointment)

            Dim strShareLink As String = CreateSharePlaceHolderLinks(shareData.DocumentRecords, strHTMLBody, shareData.ObvoLioDocumentAccessType, shareData.ConvertOption, True)

            If Not String.IsNullOrWhiteSpace(strShareLink) Then
                OfficeApplications.Outlook.Appointments.OutlookAppointment.SetBody(strShareLink, outlookAppointment)
                functionReturnValue = LEAPFunctionResult.Success
            End If

            StatusForm.StatusFormHide()
            Try
                Extension.SendEventUsingSourceToGoogle("Outlook_ObvoLioShare", appointment.Source)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' Hides the status form on the exception path too; on success this repeats the Hide
            ' above, which is harmless.
            StatusForm.StatusFormHide()
        End Try

        If functionReturnValue = LEAPFunctionResult.Failure Then
            If appointment.AppointmentItem.Recipients.Count <> 0 Then
                MsgBox($"Something went wrong with sharing your document! Please contact {[Public].PublicInformation.ApplicationName} support and quote ObvoLio.", MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Posts a share of the stored document ids for only the new recipients, then records them as
    ''' shared. Returns Failure, with no message, when pelvaVik, its ObvoLioIds or newRecipients is
    ''' Nothing, or when the post gives no response. Exceptions also show the unexpected-error
    ''' dialog.
    ''' </summary>
    Public Function UpdateShareRecipients(ByRef pelvaVik As PelvaVik, newRecipients As List(Of Outlook.Recipient)) As LEAPFunctionResult

        Dim functionReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If pelvaVik Is Nothing OrElse pelvaVik.ObvoLioIds Is Nothing OrElse newRecipients Is Nothing Then
                Exit Try
            End If

            ' The plural depends on the number of stored ids: two ids show "Updating ObvoLio
            ' Links...".
            StatusForm.StatusFormShow($"Updating ObvoLio Link{CStr(IIf(pelvaVik.ObvoLioIds.Count > 1, "s", String.Empty))}...")

            Dim authToken = Auth.LeapAuth.GetAuthToken()

            ' PostShareMessage logs its own errors and returns Nothing, so this check is the only
            ' way a network or server failure reaches the result.
            Dim lcShareResponse = PostShareMessage(pelvaVik, pelvaVik.ObvoLioIds, authToken, newRecipients)

            If lcShareResponse Is Nothing Then
                Exit Try
            End If

            ' Recipients are recorded only after a successful post, so a failed update can be
            ' retried with the same list. AddRange does not skip duplicates, unlike the Address
            ' check in ShareObvoLioLink.
            pelvaVik.ObvoLioShareRecipients.AddRange(newRecipients)
            functionReturnValue = LEAPFunctionResult.Success

            StatusForm.StatusFormHide()
            Try
                Extension.SendEventUsingSourceToGoogle("Outlook_UpdateShareDocumentRecipients", pelvaVik.Source)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' Runs on every path, including the early Exit Try, so the status form never stays
            ' open.
            StatusForm.StatusFormHide()
        End Try

        Return functionReturnValue
    End Function

    Private Function GetShareLinkPrefix(linkAddress As String) As String

        Dim prefix As String = String.Empty

        Try
            linkAddress = linkAddress.Replace("https://", "")
            linkAddress = linkAddress.Replace("http://", "")
            If linkAddress.Contains("/nodes") Then
                Dim index As Integer = linkAddress.IndexOf("/nodes")
                prefix = linkAddress.Substring(0, index)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
        End Try

        Return prefix
    End Function

    ''' <summary>
    ''' Sends a GET to the integrator link endpoint for one document and returns the ToString of the
    ''' deserialized JSON. On any error it logs, shows the unexpected-error dialog and returns an
    ''' empty string. The result and elapsed time are logged at debug level either way.
    ''' </summary>
    Private Function GetDocumentLink(documentId As String, authToken As String) As String
        Dim watch As Stopwatch = New Stopwatch
        Dim documentLink As String = String.Empty
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            watch.Start()
            Dim linkRequest As WebRequest = WebRequest.Create($"{GetObvoLioIntegratorApiUrl()}/api/v1/dto/home/documents/{documentId}/link")

            linkRequest.Method = "GET"
            linkRequest.ContentType = "application/json"
            linkRequest.ApplyDefaultRequestHeaders(authToken, _tokenService)

            Dim linkResponse As WebResponse = linkRequest.GetResponse()
            Dim dataStream = linkResponse.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            documentLink = JsonConvert.DeserializeObject(responseFromServer).ToString()
            result = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        watch.Stop()
        _logger.Debug($"GetDocumentLink - value: {result} ({watch.Elapsed})")
        Return documentLink
    End Function

    ''' <summary>
    ''' Builds an ObvoLioShareRequest for the matter, the document ids and a recipient list, POSTs
    ''' it as JSON and returns the deserialized response. Every exception is only logged and gives
    ''' Nothing, which callers treat as failure.
    ''' </summary>
    Public Function PostShareMessage(pelvaVik As PelvaVik, documentIds As List(Of String), authToken As String, Optional newRecipients As List(Of Outlook.Recipient) = Nothing) As ObvoLioShareResponse
        Dim shareRequest As HttpWebRequest
        Dim shareRequestData As ObvoLioShareRequest = New ObvoLioShareRequest
        Dim watch As Stopwatch = New Stopwatch
        Dim response As ObvoLioShareResponse = Nothing
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim outlookRecipients As List(Of Outlook.Recipient) = New List(Of Outlook.Recipient)

        Try
            ' Without newRecipients, all recipients currently on the mail are shared;
            ' UpdateShareRecipients passes only the added ones.
            If newRecipients Is Nothing Then

                For Each outlookRecipient As Object In pelvaVik.MailItem.Recipients
                    outlookRecipients.Add(CType(outlookRecipient, Outlook.Recipient))
                Next
            Else
                outlookRecipients = newRecipients
            End If

            watch.Start()
            Dim apiRequestUrl As String = GetObvoLioIntegratorApiUrl()
            Dim requestUrl As String = $"{apiRequestUrl}{"/api/share?app=automation"}"
            shareRequest = CType(WebRequest.CreateHttp(requestUrl), HttpWebRequest)
            shareRequest.Method = "POST"
            shareRequest.ContentType = "application/json"
            shareRequest.ApplyDefaultRequestHeaders(authToken, _tokenService)
            shareRequest.UserAgent = "RenmeNia Automation"

            With shareRequestData
                .MatterId = pelvaVik.MatterGUID.ToString
                .DocumentIds = documentIds
                ' Resolve runs first so a resolved recipient can use its display name, and an
                ' unresolved one falls back to its address. Any text from the first "(" onward is
                ' dropped. For "Dr. Jane Smith (Sales)", the bracket part goes, "Dr." matches a
                ' salutation once its dot is trimmed, and the remaining "Jane Smith" is split
                ' further below.
                .Recipients = outlookRecipients.Select(Function(outlookRecipient)
                                                           outlookRecipient.Resolve()
                                                           Dim recipientName As String = IIf(outlookRecipient.Resolved, outlookRecipient.Name, outlookRecipient.Address)

                                                           If recipientName.Contains("(") And recipientName.After("(").Contains("@") Then
                                                               recipientName = recipientName.Before("(")
                                                           End If

                                                           If recipientName.Contains("(") Then
                                                               recipientName = recipientName.Before("(")
                                                           End If

                                                           Dim firstName As String = recipientName.Before(" ")

                                                           ' Only the first word is checked, so a name with two
                                                           ' salutations keeps the second one.
                                                           If Salutations.Any(Function(knownSalutation) knownSalutation.Equals(firstName.TrimEnd("."c), StringComparison.OrdinalIgnoreCase)) Then
                                                               recipientName = recipientName.After(" ").Trim()
                                                           End If

                                                           ' A name that still contains "@" is treated as an
                                                           ' address: "jane@host" gives FirstName "jane" and an
                                                           ' empty LastName. Otherwise the name is split at its
                                                           ' last space: "Jane Smith" gives "Jane" and "Smith".
                                                           ' Email comes from ReturnRecipientAddress, not from
                                                           ' the parsed name.
                                                           Return New Recipient() With {.Email = pelvaVik.ReturnRecipientAddress(outlookRecipient),
                                                                .FirstName = CStr(IIf(recipientName.Contains("@"), recipientName.Before("@"), recipientName.BeforeLast(" "))),
                                                                .LastName = CStr(IIf(recipientName.Contains("@"), String.Empty, recipientName.AfterLast(" "))),
                                                                .AccessType = CStr(pelvaVik.ObvolioLinkViewType)}
                                                       End Function).ToList()

                .SendEmail = False
                .Message = String.Empty
            End With

            Dim requestData As String = JsonConvert.SerializeObject(shareRequestData)

            _logger.Debug($"POST Request: {requestUrl}")
            ' Logs the whole request body, including recipient names and addresses, at debug
            ' level.
            _logger.Debug($"ObvoLio Share Request Data: {requestData}")

            Using requestWriter As StreamWriter = New StreamWriter(shareRequest.GetRequestStream())

                requestWriter.Write(requestData)
                requestWriter.Close()
            End Using

            Using shareResponse As WebResponse = shareRequest.GetResponse()
                Using reader As StreamReader = New StreamReader(shareResponse.GetResponseStream())
                    ' The Nothing-valued response only supplies the target type,
                    ' ObvoLioShareResponse, for deserialization.
                    response = JsonConvert.DeserializeAnonymousType(reader.ReadToEnd(), response)
                End Using
            End Using
            result = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        watch.Stop()
        _logger.Debug($"PostShareMessage - value: {result} ({watch.Elapsed})")
        Return response
    End Function

    ''' <summary>
    ''' Does nothing unless the HTML body contains the fixed marker text tested here. Otherwise the
    ''' service rewrites the body for the matter and the current recipients, and UpdateEmailHtml
    ''' replaces the whole body. There is no Catch, so service and interop exceptions reach the
    ''' caller after the status form is hidden.
    ''' </summary>
    Public Sub ProcessObvolioLinks(ByRef pelvaVik As PelvaVik)
        Dim bodyText As String

        If pelvaVik.MailItem.HtmlBody.Contains("http://lc") Then
            Try
                StatusForm.StatusFormShow("Processing ObvoLio links. Please wait ...	")
                bodyText = pelvaVik.MailItem.HtmlBody
                Dim matterGuid As String = pelvaVik.MatterGUID.ToString()
                Dim recipients = pelvaVik.MailItem.Recipients
                ' The lambda captures the body, matter GUID and recipients read above, and RunSync
                ' hands its HTML result back to this synchronous method.
                Dim html = AsyncUtil.RunSync(Function()
                                                 Return ProcessObvoLioPlaceHolderLinks(bodyText, matterGuid, recipients)
                                             End Function)
                UpdateEmailHtml(pelvaVik, html, True)
            Finally
                StatusForm.StatusFormHide()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Applies the same marker test to the body read through InsertAttachment.GetHTMLBody. Unlike
    ''' the mail overload, exceptions here are caught and only logged, so the caller sees no error.
    ''' </summary>
    Public Sub ProcessObvolioLinks(ByRef appointment As AppointmentBase)
        Dim bodyHTML As String
        Dim outlookAppointment As Outlook.AppointmentItem = CType(appointment.AppointmentItem, Outlook.AppointmentItem)

        bodyHTML = InsertAttachment.GetHTMLBody(outlookAppointment)

        If bodyHTML.Contains("http://lc") Then
            Try
                StatusForm.StatusFormShow("Processing ObvoLio links. Please wait ...	")
                Dim matterGuid As String = appointment.MatterGUID.ToString()
                Dim recipients As Outlook.Recipients = outlookAppointment.Recipients
                Dim html = AsyncUtil.RunSync(Function()
                                                 Return ProcessObvoLioPlaceHolderLinks(bodyHTML, matterGuid, recipients)
                                             End Function)

                UpdateAppointmentHtml(outlookAppointment, html, True)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            Finally
                StatusForm.StatusFormHide()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Writes htmlString into the mail body, replacing it or prepending to it, then moves the Word
    ''' selection to the end of the story. With a signature, the signature is inserted there as XML,
    ''' after a new paragraph when appendNewLine is True. Without a signature, a non-replacing call
    ''' sets the body to htmlString wrapped in html and body tags.
    ''' </summary>
    Private Function UpdateEmailHtml(ByRef email As PelvaVik, ByVal htmlString As String, Optional ByVal replaceContents As Boolean = False, Optional ByVal appendNewLine As Boolean = True) As LEAPFunctionResult

        Dim functionReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim mailDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim mailSelection As Microsoft.Office.Interop.Word.Selection = Nothing

        Try
            ' The Word document behind the mail's inspector supplies the selection used to append
            ' at the end of the body.
            mailDoc = email.MailItem.GetInspector.WordEditor
            mailSelection = mailDoc.Application.Selection
            ' Read before HTMLBody is written, and its presence decides which branch runs.
            Dim signature As String = GetSignature(email.MailItem)

            If (Not String.IsNullOrWhiteSpace(signature)) Then

                If (replaceContents = True) Then
                    email.MailItem.HTMLBody = htmlString
                Else
                    email.MailItem.HTMLBody = htmlString + email.MailItem.HTMLBody
                End If

                ' EndKey with wdStory puts the cursor after all content, so the paragraph and
                ' signature land after the new HTML.
                mailSelection.EndKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)

                If (appendNewLine = True) Then
                    mailSelection.InsertParagraphAfter()
                    mailSelection.MoveDown(Microsoft.Office.Interop.Word.WdUnits.wdLine)
                End If

                mailSelection.InsertXML(signature)

            Else

                If (replaceContents = True) Then
                    email.MailItem.HTMLBody = htmlString
                Else
                    email.MailItem.HTMLBody = "<html><body>" + htmlString + "</body></html>"
                End If

                mailSelection.EndKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)

                If (appendNewLine = True) Then
                    mailSelection.InsertParagraphAfter()
                    mailSelection.MoveDown(Microsoft.Office.Interop.Word.WdUnits.wdLine)
                End If

            End If

            functionReturnValue = LEAPFunctionResult.Success
        Catch ex As Exception
            ' Interop errors are rethrown wrapped in BrilaTroException, after Finally has released
            ' the Word document and selection.
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            ' Runs even when the Catch rethrows, so both COM references are released on every
            ' path.
            If IsNothing(mailDoc) = False Then
                ElriZa.Services.Utils.ComObjects.Release(mailDoc)
                mailDoc = Nothing
            End If
            If IsNothing(mailSelection) = False Then
                ElriZa.Services.Utils.ComObjects.Release(mailSelection)
                mailSelection = Nothing
            End If
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Appointments are filled by setting htmlString on a scratch mail item, copying its Word
    ''' content through the clipboard and pasting it over the whole appointment body, then appending
    ''' the signature as in UpdateEmailHtml. The body is always replaced, and the user's clipboard
    ''' contents are overwritten.
    ''' </summary>
    Private Function UpdateAppointmentHtml(ByRef appointmentItem As Outlook.AppointmentItem, ByVal htmlString As String, Optional ByVal appendNewLine As Boolean = True) As LEAPFunctionResult

        Dim functionReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim mailItem As Outlook.MailItem = Nothing
        Dim mailDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim mailSelection As Microsoft.Office.Interop.Word.Selection = Nothing

        Try
            mailDoc = appointmentItem.GetInspector.WordEditor
            mailSelection = mailDoc.Application.Selection
            Dim signature As String = GetSignature(appointmentItem)
            ' A mail item is used because Outlook's AppointmentItem has no HTMLBody property to
            ' take the HTML directly.
            mailItem = OfficeApplications.Outlook.Outlook.OutlookApplication.CreateItem(Outlook.OlItemType.olMailItem)
            mailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML

            If (Not String.IsNullOrWhiteSpace(signature)) Then
                mailItem.HTMLBody = htmlString
                mailItem.GetInspector.WordEditor.Range.FormattedText.Copy()
                ' Range() covers the whole appointment document, so the paste replaces the
                ' existing body rather than inserting into it.
                mailDoc.Range().FormattedText.Paste()

                mailSelection.EndKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)

                If appendNewLine Then
                    mailSelection.InsertParagraphAfter()
                    mailSelection.MoveDown(Microsoft.Office.Interop.Word.WdUnits.wdLine)
                End If

                mailSelection.InsertXML(signature)

            Else
                mailItem.HTMLBody = htmlString
                mailItem.GetInspector.WordEditor.Range.FormattedText.Copy()
                mailDoc.Range().FormattedText.Paste()

                mailSelection.EndKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)

                If appendNewLine Then
                    mailSelection.InsertParagraphAfter()
                    mailSelection.MoveDown(Microsoft.Office.Interop.Word.WdUnits.wdLine)
                End If

            End If

            functionReturnValue = LEAPFunctionResult.Success
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            ' The scratch mail is closed with olDiscard before release, so it is never saved, even
            ' when an exception is being rethrown.
            If IsNothing(mailItem) = False Then
                mailItem.Close(Outlook.OlInspectorClose.olDiscard)
                ElriZa.Services.Utils.ComObjects.Release(mailItem)
                mailItem = Nothing
            End If
            If IsNothing(mailDoc) = False Then
                ElriZa.Services.Utils.ComObjects.Release(mailDoc)
                mailDoc = Nothing
            End If
            If IsNothing(mailSelection) = False Then
                ElriZa.Services.Utils.ComObjects.Release(mailSelection)
                mailSelection = Nothing
            End If
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Converts the Outlook recipients into ObvoLioRecipient entries, then awaits the share
    ''' service, which returns the processed HTML. A recipient is skipped when its Address equals an
    ''' Email already collected.
    ''' </summary>
    Private Async Function ProcessObvoLioPlaceHolderLinks(htmlBody As String, matterGuid As String, recipients As Object) As Task(Of String)
        Dim regionalRecipients As List(Of ObvoLioRecipient) = New List(Of ObvoLioRecipient)

        ' recipients arrives as Object, so the loop enumerates it late-bound and casts each item
        ' to Outlook.Recipient.
        For Each outlookRecipient As Outlook.Recipient In recipients

            If (Not regionalRecipients.Any(Function(r) r.Email = outlookRecipient.Address)) Then
                Dim regionalRecipient As ObvoLioRecipient = New ObvoLioRecipient
                regionalRecipient.FirstName = outlookRecipient.Name
                regionalRecipient.LastName = outlookRecipient.Name
                regionalRecipient.Email = outlookRecipient.GetRecipientSMTPAddress()
                ' Each recipient is released right after its values are read and is not used again
                ' in the loop.
                ElriZa.Services.Utils.ComObjects.Release(outlookRecipient)
                regionalRecipients.Add(regionalRecipient)
            End If
        Next
        ' An unresolved share service throws ObvoLioException instead of returning the body
        ' unchanged.
        If _obvoLioShareService IsNot Nothing Then
            Return Await _obvoLioShareService.ProcessPlaceHolderLinksAsync(htmlBody, matterGuid, regionalRecipients, Auth.LeapAuth.GetAuthToken())
        Else
            Throw New ObvoLioException(My.Resources.Resources.ObvoLio_SharingUnavailable_Error)
        End If
    End Function

    ''' <summary>
    ''' Asks the service to remove the placeholder links for the given ids and returns the new body.
    ''' The original body is returned unchanged when the service is missing, the call throws, or the
    ''' result is blank. Only strings are returned despite the Object return type.
    ''' </summary>
    Public Function RemovePlaceholderLinksFromBody(body As String, documentIds As List(Of String)) As Object
        Dim removedText As String = String.Empty
        Try
            If _obvoLioShareService IsNot Nothing Then
                ' Result blocks until the service finishes, and its failures arrive as an
                ' AggregateException. That exception, like the ObvoLioException below, is caught
                ' and only logged.
                removedText = Task.Run(Function() _obvoLioShareService.RemovePlaceholderLinksFromBody(body, documentIds, My.AutomationSettings.FirmGUID.ToString, False, Auth.LeapAuth.GetAuthToken())).Result
            Else
                Throw New ObvoLioException(My.Resources.Resources.ObvoLio_SharingUnavailable_Error)
            End If

            If Not String.IsNullOrWhiteSpace(removedText) Then
                Return removedText
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return body
    End Function

    ''' <summary>
    ''' Documents become placeholder links in the order given. A Nothing or empty list still calls
    ''' the service, with no links. The call runs on the thread pool and blocks on Result, so the
    ''' awaited work does not need the calling thread's context. Service errors come back wrapped in
    ''' an AggregateException, and a missing service throws ObvoLioException.
    ''' </summary>
    Public Function CreateSharePlaceHolderLinks(ByRef documents As List(Of XElement), body As String, ByRef obvoLioDocumentAccessType As ObvoLioDocumentAccessType, convertOption As String,
                                                includingSharedDocuments As Boolean) As String
        Dim placeHolderLinksList = New List(Of ObvolioPlaceholderLink)()
        Dim insertString As String

        If (documents IsNot Nothing AndAlso documents.Count > 0) Then
            For Each documentRecord In documents
                Dim placeHolderLink As ObvolioPlaceholderLink = New ObvolioPlaceholderLink()
                ' Value on the element sequence reads the first matching child, and a missing
                ' child gives Nothing.
                placeHolderLink.Id = Convert.ToString((documentRecord.Elements("RecordId")).Value)
                placeHolderLink.FileExtension = Convert.ToString((documentRecord.Elements("Type")).Value)
                placeHolderLink.Filename = Convert.ToString((documentRecord.Elements("Name")).Value)
                ' Every document in one call gets the same access type and convert option.
                placeHolderLink.AccessType = obvoLioDocumentAccessType
                placeHolderLink.ConvertOption = convertOption
                placeHolderLinksList.Add(placeHolderLink)
            Next
        End If

        If _obvoLioShareService IsNot Nothing Then
            ' The firm id passed here comes from AutomationSettings, not from InstalledFirmGuid.
            insertString = Task.Run(Function() _obvoLioShareService.AddPlaceHolderLinksToBody(body, placeHolderLinksList, My.AutomationSettings.FirmGUID.ToString, includingSharedDocuments, Auth.LeapAuth.GetAuthToken())).Result
        Else
            Throw New ObvoLioException(My.Resources.Resources.ObvoLio_SharingUnavailable_Error)
        End If

        Return insertString
    End Function

    ''' <summary>
    ''' Upper-cases the enum value's name and picks one of six fixed icon addresses. For example, a
    ''' value named Docx maps to the document icon and Xlsx to the spreadsheet icon. NOTAPPLICABLE
    ''' and NA share the PDF icon, and any unlisted name gets the image icon.
    ''' </summary>
    Private Function GetFileTypeImageFilePath(documentFileType As FileType) As String
        Dim fileTypeImageFilePath As String

        Select Case documentFileType.ToString().ToUpper()
            Case "DOC", "DOCX", "RTF"
                fileTypeImageFilePath = "https://cdn.documents.example/gui/images/doctype/png/1x/doctype-doc.png"
            Case "XLS", "XLSX"
                fileTypeImageFilePath = "https://cdn.documents.example/gui/images/doctype/png/1x/doctype-excel.png"
            Case "MSG"
                fileTypeImageFilePath = "https://cdn.documents.example/gui/images/doctype/png/1x/doctype-email-sent.png"
            Case "PDF", "NOTAPPLICABLE", "NA"
                fileTypeImageFilePath = "https://cdn.documents.example/gui/images/doctype/png/1x/doctype-pdf.png"
            Case "ZIP"
                fileTypeImageFilePath = "https://cdn.documents.example/gui/images/doctype/png/1x/doctype-zip-folder-24.png"
            Case Else
                fileTypeImageFilePath = "https://cdn.documents.example/gui/images/doctype/png/1x/doctype-image.png"
        End Select

        Return fileTypeImageFilePath
    End Function

    ''' <summary>
    ''' Builds the display link for one shared document, taking the name and extension from the
    ''' record with the same RecordId. Errors are logged and give Nothing, including when no record
    ''' matches (the Name lookup then fails on Nothing) and when several match (SingleOrDefault
    ''' throws).
    ''' </summary>
    Private Function MapDocumentToShareLink(sharedDocument As Document, documentRecords As List(Of XElement), numRecipients As Integer, Optional determineFileTypeImage As Boolean = False) As ObvoLioShareLink
        Dim shareLink As ObvoLioShareLink = Nothing

        Try
            Dim filename As String = documentRecords.SingleOrDefault(Function(element As XElement) element.<RecordId>.Value.ToString() = sharedDocument.Id).<Name>.Value.ToString()
            Dim documentExtension As String = documentRecords.SingleOrDefault(Function(element As XElement) element.<RecordId>.Value.ToString() = sharedDocument.Id).<Type>.Value.ToString()

            ' The extension is lower-cased only when appended. Name "Report" with extension "pdf"
            ' gives "Report.pdf". Name "Report.PDF" with extension "pdf" stays as it is, because
            ' the lower-cased name already ends with ".pdf".
            If (Not String.IsNullOrEmpty(documentExtension) AndAlso Not filename.ToLower().EndsWith($".{documentExtension}")) Then
                filename = $"{filename}.{documentExtension.ToLower()}"
            End If

            Dim fileTypeImageFilePath As String = Nothing

            If (determineFileTypeImage) Then
                fileTypeImageFilePath = GetFileTypeImageFilePath(sharedDocument.FileExtension)
            End If

            ' Remove the sharedTo parameter when multiple recipients
            Dim documentUrl As String

            ' With two recipients, a URL whose query is a=1&sharedTo=x&b=2 becomes the same
            ' scheme, host and path followed by ?a=1&b=2. Any parameter whose name starts with
            ' "sharedTo" is removed.
            If (numRecipients > 1) Then
                Dim documentUri = New UriBuilder(sharedDocument.DocumentUrl).Uri
                Dim uriQueryParameters = documentUri.Query.Trim("?"c).Split("&"c)
                Dim uriQuery = String.Join("&", uriQueryParameters.Where(Function(param) Not param.StartsWith("sharedTo")))
                documentUrl = $"{documentUri.GetLeftPart(UriPartial.Path)}?{uriQuery}"
            Else
                documentUrl = sharedDocument.DocumentUrl
            End If

            shareLink = New ObvoLioShareLink()
            shareLink.DocumentId = sharedDocument.Id
            shareLink.DocumentName = filename
            shareLink.DocumentUrl = documentUrl
            shareLink.FileTypeImageFilePath = fileTypeImageFilePath
            shareLink.DocumentFileType = sharedDocument.FileType.ToString().ToLower()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return shareLink
    End Function

    ''' <summary>
    ''' Requests one combined PDF of the given records for the matter and returns its path. It
    ''' returns an empty string if GetFiles fails, returns other than exactly one file, or that file
    ''' does not exist. Exceptions are logged and shown in the unexpected-error dialog.
    ''' </summary>
    Public Function CreateCombinedPDF(addSecurity As Boolean, combinedPDFName As String, matterGUID As Guid, oAttachments As List(Of XElement)) As String

        Dim strPathToDoc As String = String.Empty
        Dim objFileRequest As FileRequest = Nothing
        Dim RecyClass As New Deletetor()

        Try

            StatusForm.StatusFormAddMessage("Preparing attachments. Please Wait ...")
            objFileRequest = New FileRequest(matterGUID)
            objFileRequest.OutputFormat = FileRequest.FileRequestFormat.PDF
            objFileRequest.AddSecurity = addSecurity
            objFileRequest.CombinedPDF = True
            objFileRequest.CombinePDFName = combinedPDFName

            For Each oAttachment As XElement In oAttachments
                ' Adds each record's first RecordId element itself, which is Nothing when the
                ' record has none.
                objFileRequest.InputRecords.Add(oAttachment.<RecordId>.FirstOrDefault())
            Next

            ' The output directory is passed to AddDirectory before GetFiles runs, so it is
            ' registered even when the request fails.
            RecyClass.AddDirectory(objFileRequest.OutputDirectory.FullName)

            If (objFileRequest.GetFiles(True, False) = LEAPFunctionResult.Success) Then
                If (objFileRequest.ReturnedFiles.Count = 1 AndAlso File.Exists(objFileRequest.ReturnedFiles.First())) Then
                    strPathToDoc = objFileRequest.ReturnedFiles.First()
                End If
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' Removes the "Preparing attachments" message on every path.
            StatusForm.StatusFormRemoveLastMessage()
        End Try

        Return strPathToDoc
    End Function

    ''' <summary>
    ''' Uploads a PDF to the docs API as multipart form data, with the metadata in a docMetaInfo
    ''' header. Returns the parsed response with MatterId and UserId copied from the request, or
    ''' Nothing on any failure. A name ending in ".pdf" loses it, so "Bundle.pdf" becomes "Bundle",
    ''' but "Bundle.PDF" is kept because EndsWith here is case-sensitive.
    ''' </summary>
    Public Function SaveDocumentToServer(filename As String, pdfFilePath As String, firmGUID As String, matterGUID As String, ownerUserGUID As String) As DocsApiUploadResponse

        Dim docInfo As DocMetaInfo = New DocMetaInfo()
        Dim watch As Stopwatch = New Stopwatch
        Dim response As DocsApiUploadResponse = Nothing

        Try
            watch.Start()
            docInfo.FirmId = firmGUID
            docInfo.MatterId = matterGUID
            docInfo.DocName = CStr(IIf(filename.EndsWith(".pdf"), filename.BeforeLast("."), filename))
            docInfo.FileType = "pdf"

            With docInfo
                ' Both ids are new GUIDs generated on the client for every call.
                .DocumentId = Guid.NewGuid.ToString
                .UserId = ownerUserGUID
                .LatestVersionId = Guid.NewGuid.ToString
            End With

            Dim staffXML As XElement = Nothing

            Try
                ' A staff file that fails to load does not stop the upload; StaffInitials then
                ' stays Nothing.
                XML.XML.LoadXMLFile(staffXML, My.FilePaths.FilePaths.StaffXML(My.Staff.Staff.StaffGUID).FullName, False, 5, True)
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            docInfo.StaffInitials = If(Not IsNothing(staffXML), staffXML.<Initials>.Value, Nothing)

            Dim apiRequestUrl As String = $"{ApiTools.GetDocsApiFromDesktopConfig()}/api/v1/docfiles"
            Dim uploadRequest As HttpRequestMessage = New HttpRequestMessage With {
                    .RequestUri = New Uri(apiRequestUrl),
                    .Method = HttpMethod.Post
                }

            Dim authToken = Auth.LeapAuth.GetAuthToken()

            uploadRequest.ApplyDefaultRequestHeaders(authToken, _tokenService)

            ' The header carries docInfo as Base64, and the log line shows the same data as
            ' readable JSON.
            Dim jsonData As String = docInfo.ToBase64String
            _logger.Debug($"Adding a header for the request API: {apiRequestUrl} | jsonData: {JsonConvert.SerializeObject(docInfo)}")
            uploadRequest.Headers.Add("docMetaInfo", jsonData)

            Using client As HttpClient = New HttpClient()
                Dim content As MultipartFormDataContent = New MultipartFormDataContent()

                ' A blank path throws, and the outer Catch shows the dialog, so the function
                ' returns Nothing.
                If Not String.IsNullOrWhiteSpace(pdfFilePath) Then
                    Dim fileContent As ByteArrayContent = New ByteArrayContent(pdfFilePath.ToByteArray())
                    content.Add(fileContent)

                    fileContent.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("form-data") With {
                        .Name = docInfo.DocName,
                        .FileName = docInfo.DocName
                    }
                Else
                    Dim errorMessage As String = $"The document path was not found, please try again. filePath: ({pdfFilePath})"
                    _logger.Debug(errorMessage)

                    Throw New ApplicationException(errorMessage)
                End If

                uploadRequest.Content = content
                _logger.Debug($"Sending request to API: {apiRequestUrl} | request: {uploadRequest.Method} {uploadRequest.RequestUri}")
                ' Result blocks until the upload completes, and transport failures arrive as an
                ' AggregateException caught below.
                Dim postTagOnFileResult As HttpResponseMessage = client.SendAsync(uploadRequest).Result
                Dim resultsAsString As String = postTagOnFileResult.Content.ReadAsStringAsync().Result

                ' A response is treated as failed if the status is unsuccessful or if its body
                ' contains the text "Error", even when the status is successful.
                If (Not postTagOnFileResult.IsSuccessStatusCode) Or resultsAsString.Contains("Error") Then
                    _logger.Debug($"Error uploading saved document. SaveFileToServer Error: {resultsAsString} TimeTaken: ({watch.Elapsed})")
                Else
                    ' MatterId and UserId are set after parsing because the upload response does
                    ' not supply them.
                    response = JsonConvert.DeserializeAnonymousType(resultsAsString, response)
                    response.MatterId = docInfo.MatterId
                    response.UserId = docInfo.UserId
                End If
            End Using
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Resolves IDnsConfigService on every call rather than keeping it like the share service.
    ''' </summary>
    Private Function GetObvoLioIntegratorApiUrl() As String
        Return ServiceLocator.Resolve(Of IDnsConfigService)().ObvoLioIntegratorApi
    End Function

    ''' <summary>
    ''' recordId, fileName and ext are mapped from the upload JSON. MatterId and UserId have no JSON
    ''' name and are filled in by SaveDocumentToServer after parsing.
    ''' </summary>
    Public Class DocsApiUploadResponse

        <JsonProperty("recordId")>
        Public Property RecordId As String
        <JsonProperty("fileName")>
        Public Property Filename As String
        <JsonProperty("ext")>
        Public Property Extension As String
        Public Property MatterId As String
        Public Property UserId As String
    End Class

End Module
End Namespace
