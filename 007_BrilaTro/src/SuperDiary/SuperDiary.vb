' Links Outlook tasks and appointments with a SuperDiary server API and decides which Outlook
' items belong to that flow. Most Friend methods follow one sequence: show the status form, read
' the API URL from config, fetch an auth token and throw BrilaTroException if it is Nothing,
' resolve ISuperDiaryAPIService from the ServiceLocator, make one service call, then hide the
' status form in Finally. Request builders turn Outlook items into request objects; for
' appointments the RTF body becomes HTML, embedded images are inlined as base64 and online-meeting
' join blocks are stripped. Module state is the firm flag cached per firm XML path, the
' EntryID-to-create-type dictionary that IsSuperdiaryItem fills and the Remove methods empty, and
' SuperDiaryUserInfo set by IsSuperDiaryUser.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Text.RegularExpressions
Imports System.Text
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports ElriZa.Services.SuperDiary
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports System.Net.Http.Headers
Imports ElriZa.Services
Imports Newtonsoft.Json
Imports BrilaTro.Modules.Auth
Imports BrilaTro.Tools

Namespace SuperDiary
Public Module SuperDiary

    ''' <summary>
    ''' Set by IsSuperDiaryUser from GetUserInfo once a token is found, so after any such call it
    ''' can hold Nothing, an empty list or a filled list.
    ''' </summary>
    Public SuperDiaryUserInfo As List(Of UserInfo) = Nothing

    ''' <summary>
    ''' Maps an Outlook EntryID to the create type IsSuperdiaryItem worked out, so later checks skip
    ''' reading item properties. AddEntryIdToList adds entries; RemoveItemFromList,
    ''' RemoveLegacyItemFromList and ConvertSuperdiaryItemToLegacy take them out. Dictionary.Add
    ''' throws on an existing key, so a second add for the same EntryID ends in the logged catch.
    ''' </summary>
    Private _outlookItems As Dictionary(Of String, ItemCreateType) = New Dictionary(Of String, ItemCreateType)

    ''' <summary>
    ''' Path the cached firm answer belongs to; starting empty means the first IsFirmUsingSuperDiary
    ''' call always sees a change and does the lookup.
    ''' </summary>
    Private _firmXMLFilepath As String = String.Empty

    ''' <summary>
    ''' Three states: Nothing means not looked up yet for the current path; True or False is the
    ''' cached answer.
    ''' </summary>
    Private _isFirmUsingSuperDiary? As Boolean = Nothing

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("SuperDiary")
    ''' <summary>
    ''' Resolved once, when the module is first used, and handed to ApiRequestHelper when
    ''' GetUserInfo builds its request.
    ''' </summary>
    Private _tokenService As ITokenService = ServiceLocator.Resolve(Of ITokenService)()

    ''' <summary>
    ''' Members are sent by name through ToString in SubscribeToNotifications, so renaming a member
    ''' changes the string the server receives.
    ''' </summary>
    Public Enum NotificationSubscriptionType
        [Event]
        Task
        Mail
    End Enum

    ''' <summary>
    ''' Saves attachment to SuperDiary - Document Store Service
    ''' </summary>
    ''' <param name="fileName">Attachment name</param>
    ''' <param name="fileByteContent">Attachment stream</param>
    ''' <returns></returns>
    Friend Function SaveAttachmentToSuperDiary(ByVal fileName As String, fileByteContent As Byte()) As String
        Dim attachmentId As String
        ' No Catch here: a missing token or a service failure propagates to the caller, and the
        ' Finally still hides the status form.
        Try
            StatusForm.StatusFormShow("Saving Attachment...")
            ' The URL and token are read fresh on every call; nothing is cached in this module for
            ' them.
            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig
            Dim authToken As String = LeapAuth.GetAuthToken

            ' Only Nothing is rejected; an empty token goes on to the service.
            If authToken Is Nothing Then
                Throw New BrilaTroException("The attachment could not be saved to", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            Dim superDiaryApiService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            ' The service's id is returned as a string unchanged; the LEAPAppointment overload
            ' converts the same call's result with CInt.
            attachmentId = superDiaryApiService.UploadAttachment(apiPath, authToken, fileByteContent, fileName)

        Finally

            StatusForm.StatusFormHide()

        End Try
        Return attachmentId

    End Function


    Friend Function SaveTaskToSuperDiary(ByVal task As LEAPTask) As Integer

        ' Unlike the other save methods, this one catches and shows errors itself, so 0 is what
        ' the caller gets whenever the save fails.
        Dim taskId As Integer = 0
        Dim superDiaryService As ISuperDiaryAPIService

        Try

            StatusForm.StatusFormShow("Saving Task...")

            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig
            Dim authToken As String = LeapAuth.GetAuthToken

            If authToken Is Nothing Then
                Throw New BrilaTroException("Unable to get an auth token")
            End If

            superDiaryService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()

            ' Building the request reads the Outlook task and can change its Status (see
            ' CreateRequestFromTask), and that happens before the server is contacted.
            Dim request As SuperDiaryTaskRequest = CreateRequestFromTask(task, authToken)
            Dim taskResponse As SuperDiaryTodoResponse

            taskResponse = superDiaryService.CreateTask(apiPath, request, authToken)

            ' If the service returns Nothing, reading Id throws into the general Catch below and
            ' taskId stays 0.
            taskId = taskResponse.Id
            StatusForm.StatusFormHide()

        Catch exLEAPExpected As BrilaTroException

            ' BrilaTroException marks expected failures such as the missing token and gets the
            ' expected-error dialog; everything else gets the unexpected-error dialog.
            _logger.Error(exLEAPExpected)
            ErrorHandlerUtils.ShowExpectedError(exLEAPExpected, My.AutomationSettings.ApplicationName, "Unable to save the task to the server")

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to save the task to the server")

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return taskId

    End Function

    Friend Function SaveAppointmentToSuperDiary(ByVal appointment As SuperDiaryAPIAppointment, ByVal attachmentsList As List(Of AttachmentItem), ByVal attendeesList As List(Of EmailAddress)) As Integer

        ' No Catch: failures propagate after the Finally hides the status form, so callers must
        ' handle exceptions rather than test for 0.
        Dim appointmentId As Integer

        Try

            StatusForm.StatusFormShow("Saving Appointment...")

            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig
            Dim authToken As String = LeapAuth.GetAuthToken

            If authToken Is Nothing Then
                Throw New BrilaTroException("The appointment could not be saved to", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            Dim superDiaryService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            ' The builder may write a staff id from the token into appointment.OrganiserStaffId,
            ' so the caller's object can change even when the API call fails.
            Dim request As SuperDiaryAppointmentRequest = CreateRequestFromAppointment(appointment, authToken, attachmentsList, attendeesList)
            Dim appointmentResponse As SuperDiaryAppointmentResponse
            appointmentResponse = superDiaryService.CreateAppointment(apiPath, request, authToken)
            appointmentId = appointmentResponse.Id

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return appointmentId

    End Function

    Friend Function SubscribedToTaskNotifications() As Boolean

        ' Returns only what the service returns; every failure, including the missing token,
        ' leaves as a BrilaTroException whose message depends on whether NetworkUtil.CanPingUri
        ' succeeds.
        Try

            Dim authToken As String = LeapAuth.GetAuthToken
            If authToken Is Nothing Then
                Throw New BrilaTroException("Unable to get LeapAuth Token", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            Dim superDiaryApiService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()

            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig

            Return superDiaryApiService.SubscribeToTaskNotifications(apiPath, authToken)

        Catch ex As Exception

            ' The token exception thrown above is caught here too and rewrapped. Online and
            ' offline, ex is kept as the cause.
            If NetworkUtil.CanPingUri <> True Then
                Throw New BrilaTroException("You appear to be working offline." & Environment.NewLine & My.AutomationSettings.ApplicationName & " cannot complete this action.", ex)
            Else
                Throw New BrilaTroException("Unable to subscribe to notifications." & Environment.NewLine & My.AutomationSettings.ApplicationName & " cannot complete this action.", ex)
            End If
        End Try

    End Function

    Private Function CreateRequestFromTask(ByVal leapTask As LEAPTask, ByVal token As String) As SuperDiaryTaskRequest

        ' The owner's address is the current Outlook user's SMTP address, while the owner's name
        ' comes from taskItem.Owner and the staff id from leapTask, so the three can describe
        ' different people.
        Dim currentUserEmailAddress As String
        ' GetEmail shows its own error and returns an empty string on failure, so the owner
        ' address can be empty without this method failing.
        currentUserEmailAddress = GetEmail(OfficeApplications.Outlook.Outlook.OutlookApplication.Session.CurrentUser.AddressEntry)

        Dim request = New SuperDiaryTaskRequest
        Dim taskItem As Outlook.TaskItem = leapTask.TaskItem

        With OfficeApplications.Outlook.Outlook.OutlookApplication.Session.CurrentUser

            With request
                .Body = taskItem.Body
                .Importance = taskItem.Importance
                .MatterId = leapTask.MatterGUID.ToString
                .MatterNo = leapTask.MatterFileNumber

                ' Due and Start are sent only when the due date's year is below 4501. When they
                ' are sent, both take the same value.
                If taskItem.DueDate.Year < 4501 Then
                    .Due = taskItem.DueDate
                    .Start = taskItem.DueDate
                End If

                ' The time zone is a fixed literal for every task, whereas appointments take
                ' theirs from the Outlook item's StartTimeZone.
                .Timezone = "Australia/Sydney"

                ' Owner of task
                Dim assignees As New List(Of EmailAddress)
                ' The owner goes only on .Owner; it is not added to the assignees list built
                ' below.
                Dim owner As New EmailAddress
                owner.Address = currentUserEmailAddress
                owner.StaffId = leapTask.OrganiserStaffId
                owner.Name = taskItem.Owner
                Dim status = ""

                ' Maps each Outlook status to the string name the request carries, e.g.
                ' olTaskInProgress gives "InProgress" and olTaskComplete gives "Completed".
                Select Case (taskItem.Status)
                    Case = Outlook.OlTaskStatus.olTaskNotStarted
                        status = "NotStarted"
                    Case = Outlook.OlTaskStatus.olTaskInProgress
                        status = "InProgress"
                    Case = Outlook.OlTaskStatus.olTaskComplete
                        status = "Completed"
                    Case = Outlook.OlTaskStatus.olTaskWaiting
                        status = "Waiting"
                    Case Else
                        ' Any status not listed, olTaskDeferred included, is sent as "Deferred",
                        ' and the Outlook item's Status is also set to deferred; the item is not
                        ' saved here.
                        taskItem.Status = Outlook.OlTaskStatus.olTaskDeferred
                        status = "Deferred"
                End Select

                .Status = status
                .Owner = owner

                ' A new list is filled so later changes to the request's list leave
                ' leapTask.SuperdiaryAssignees untouched; the EmailAddress objects themselves are
                ' shared.
                For Each s In leapTask.SuperdiaryAssignees
                    assignees.Add(s)
                Next

                .Subject = taskItem.Subject
                .Assignees = assignees
                ' The same year cutoff used for Due decides whether a reminder time is sent.
                If taskItem.ReminderTime.Year < 4501 Then
                    .ReminderDateTime = taskItem.ReminderTime
                End If

            End With

        End With

        Return request

    End Function

    Private Function GetEmbeddedAttachmentData(attachments As Outlook.Attachments) As Dictionary(Of String, String)

        ' Builds a map from content id to base64 data, used by InsertEmbeddedImagesToHTML to match
        ' cid: image sources.
        Dim dictionaryData As New Dictionary(Of String, String)()
        Dim embeddedContentIdSchema As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001E"
        Dim attachTypeSchema As String = "http://schemas.microsoft.com/mapi/proptag/0x37140003"
        Dim attachEncodingSchema As String = "http://schemas.microsoft.com/mapi/proptag/0x37010102"
        Dim contentId As String
        Dim attachType As Object

        Dim attachEncoding As Object

        For Each attachment In attachments

            ' TryCast gives Nothing when the property is not a String, and the blank check below
            ' then skips that attachment.
            contentId = TryCast(attachment.PropertyAccessor.GetProperty(embeddedContentIdSchema), String)
            attachType = attachment.PropertyAccessor.GetProperty(attachTypeSchema)

            ' Only attachments that have a content id and whose attachTypeSchema property equals 4
            ' are collected; the comparison is late-bound on the Object value.
            If Not String.IsNullOrWhiteSpace(contentId) AndAlso attachType = 4 Then

                attachEncoding = attachment.PropertyAccessor.GetProperty(attachEncodingSchema)

                ' The binary property read through attachEncodingSchema is turned into base64 text
                ' for a data URI.
                Dim base64data As String = Convert.ToBase64String(attachEncoding)

                ' When two attachments share a content id, the first one wins and later ones are
                ' ignored.
                If Not dictionaryData.ContainsKey(contentId) Then
                    dictionaryData.Add(contentId, base64data)
                End If

            End If

        Next

        Return dictionaryData

    End Function

    Private Sub InsertEmbeddedImagesToHTML(htmlDoc As HtmlAgilityPack.HtmlDocument, ByVal attachments As Outlook.Attachments)

        ' Rewrites img src values of the form "cid:..." into base64 data URIs using the attachment
        ' map; tags with no matching attachment keep their src.
        Dim dictAttachmentData As Dictionary(Of String, String) = GetEmbeddedAttachmentData(attachments)

        If dictAttachmentData.Count > 0 Then

            ' If there are attachments in the Dictionary
            Dim imgTags As HtmlAgilityPack.HtmlNodeCollection = htmlDoc.DocumentNode.SelectNodes("//img")

            If imgTags IsNot Nothing Then
                ' If there are <img> tags in the email's HTML

                Dim src As HtmlAgilityPack.HtmlAttribute
                Dim cidValue As String
                Dim base64ImageValue As String

                For Each imgTag As HtmlAgilityPack.HtmlNode In imgTags
                    src = imgTag.Attributes("src")

                    If src.Value.StartsWith("cid:") Then
                        ' If the image is embedded using the old style "cid", replace it with the html base64 

                        cidValue = src.Value.Replace("cid:", "")

                        If dictAttachmentData.TryGetValue(cidValue, base64ImageValue) Then
                            ' Every inlined image is labelled image/png whatever its real format.
                            src.Value = String.Format("data:image/png;base64,{0}", base64ImageValue)
                        End If

                    End If

                Next

            End If

        End If

    End Sub

    Private Function GetHTMLBody(appointment As Outlook.AppointmentItem) As String

        'Retrieve the RTF body from the appointment
        'Convert the RTF body into HTML
        Dim html As String = RtfPipe.Rtf.ToHtml(Encoding.Default.GetString(appointment.RTFBody))

        ' Removes commented lines in the HTML body
        html = Regex.Replace(html, "<!--.*?-->", String.Empty, RegexOptions.Singleline)

        Dim htmlDoc As New HtmlAgilityPack.HtmlDocument()
        ' These options make the parser repair bad nesting and close still-open tags at the end,
        ' so the XPath queries below run on a well-formed tree.
        htmlDoc.OptionFixNestedTags = True
        htmlDoc.OptionAutoCloseOnEnd = True
        htmlDoc.LoadHtml(html)

        ' We need a <head> element with a <style> element which has the WholeBody class so the CSS of email signatures are applied properly in the Appointment card.
        ' Note: The HTML does not contain a head element, so this must be added if needed.

        Dim appointmentCSS As String = ".MsoNormal {margin: 0; padding: 0;}"

        ' When a head style exists the CSS text is appended to it; otherwise a new style element
        ' is appended at the end of the document root, not inside a head element.
        Dim headStyle As HtmlAgilityPack.HtmlNode = htmlDoc.DocumentNode.SelectSingleNode("//head/style")
        Dim calendarCSS As HtmlAgilityPack.HtmlTextNode = htmlDoc.CreateTextNode(appointmentCSS)
        Dim isNewStyle As Boolean = False
        If headStyle Is Nothing Then
            headStyle = htmlDoc.CreateElement("style")
            isNewStyle = True
        End If

        headStyle.AppendChild(calendarCSS)

        If isNewStyle Then
            htmlDoc.DocumentNode.AppendChild(headStyle)
        End If

        ' See if there are any attachments
        If appointment.Attachments IsNot Nothing AndAlso appointment.Attachments.Count > 0 Then
            InsertEmbeddedImagesToHTML(htmlDoc, appointment.Attachments)
        End If

        Return htmlDoc.DocumentNode.OuterHtml

    End Function

    Friend Function GetOrganiser(ByVal appointment As Outlook.AppointmentItem, ByVal superDiaryAPIAppointment As SuperDiaryAPIAppointment) As EmailAddress

        ' Builds the organizer address from Outlook where possible, falling back to the fields
        ' already stored on superDiaryAPIAppointment.
        Dim sent As New EmailAddress

        Try
            ' If GetOrganizer fails or returns Nothing, the exception is logged and the stored
            ' organiser email and name are used instead. GetEmail catches its own errors, so a
            ' failed address lookup gives an empty Address rather than the fallback.
            Dim app As Outlook.AddressEntry = appointment.GetOrganizer
            sent.Address = GetEmail(app)
            sent.Name = app.Name
        Catch ex As Exception
            _logger.Error(ex)
            sent.Address = superDiaryAPIAppointment.OrganiserEmail
            sent.Name = superDiaryAPIAppointment.OrganiserName
        End Try

        ' Owner of Appointment
        sent.StaffId = superDiaryAPIAppointment.OrganiserStaffId

        Return sent

    End Function


    Private Function CreateRequestFromAppointment(ByVal leapAppointment As SuperDiaryAPIAppointment, ByVal token As String, ByVal attachmentsList As List(Of AttachmentItem), ByVal attendeesList As List(Of EmailAddress)) As SuperDiaryAppointmentRequest

        ' Attachments and attendees start from the caller's lists; the rest of the request is
        ' filled from the Outlook appointment below.
        Dim request As SuperDiaryAppointmentRequest = New SuperDiaryAppointmentRequest() With {.Attachments = attachmentsList, .Attendees = attendeesList}
        Dim appointment As Outlook.AppointmentItem = leapAppointment._appointmentItem

        Dim location As String = ""
        ' Location defaults to an empty string so the request never carries Nothing for it.
        If Not IsNothing(appointment.Location) Then location = appointment.Location

        Dim sBody As String = ""
        ' An RTF body is preferred and converted to HTML; plain Body text is used only when no RTF
        ' body exists, and an empty string when neither exists.
        If Not IsNothing(appointment.RTFBody) Then
            sBody = GetHTMLBody(appointment)
        ElseIf Not IsNothing(appointment.Body) Then
            sBody = appointment.Body
        End If

        ' A missing organiser staff id is taken from the token and written back onto
        ' leapAppointment, which GetOrganiser then reads when .Organizer is filled.
        If String.IsNullOrEmpty(leapAppointment.OrganiserStaffId) Then
            leapAppointment.OrganiserStaffId = TokenUtils.GetTokenStaffId(token)
        End If

        With request
            .Body = sBody
            .Importance = appointment.Importance
            .IsAllDay = appointment.AllDayEvent
            ' Requests built here are always sent as unconfirmed.
            .IsConfirmed = False
            .Location = location
            .MatterId = leapAppointment.MatterGUID.ToString
            .MatterNo = leapAppointment.MatterNum
            .Start = appointment.Start
            .End = appointment.End
            .Subject = appointment.Subject
            ' Sent as the number of minutes before the start, as Outlook stores it.
            .Reminder = appointment.ReminderMinutesBeforeStart
            ' The time zone comes from the appointment's own start time zone, unlike tasks, which
            ' send a fixed value.
            .Timezone = appointment.StartTimeZone.ID

            ' Assignees
            Dim assignees As List(Of EmailAddress) = New List(Of EmailAddress)

            ' Owner of Appointment
            .Organizer = GetOrganiser(appointment, leapAppointment)

            ' Participant
            For Each rcp As Microsoft.Office.Interop.Outlook.Recipient In appointment.Recipients
                If rcp.Type <> Outlook.OlMailRecipientType.olOriginator Then
                    Dim pa As Outlook.PropertyAccessor = rcp.PropertyAccessor
                    assignees.Add(New EmailAddress With {.Address = pa.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E").ToString(), .Name = rcp.Name})
                End If
            Next

            .Attendees = leapAppointment.SuperdiaryAttendees
            .CriticalDateId = leapAppointment.CriticalDateId
            .ClientId = leapAppointment.AppointmentGuid.ToString

            ' The online-meeting block is added only when a provider meeting id exists; link
            ' stripping from the body happens only for the "msteams" provider.
            If (Not String.IsNullOrEmpty(leapAppointment.OnlineProviderMeetingID)) Then
                If leapAppointment.OnlineProvider = "msteams" Then
                    .Body = RemoveMeetingLinks(.Body) ' remove the link in the body
                End If
                ' The request carries the provider name plus both the provider's meeting id and
                ' the OnlineMeetingID.
                .OnlineMeeting = New OnlineMeetingRequest With {.Provider = leapAppointment.OnlineProvider, .ProviderMeetingId = leapAppointment.OnlineProviderMeetingID, .MeetingId = leapAppointment.OnlineMeetingID}
            End If
        End With

        Return request

    End Function

    Private Function RemoveMeetingLinks(ByVal htmlBody As String) As String
        ' Removes the online-meeting join block from the HTML: the grandparent of each join anchor
        ' and of each underscore separator span, then empty divs and the last paragraph. Removal
        ' happens in two passes, so the empty-div check runs after the join block is gone.
        Dim htmlDoc As New HtmlAgilityPack.HtmlDocument()
        htmlDoc.OptionFixNestedTags = True
        htmlDoc.OptionAutoCloseOnEnd = True
        htmlDoc.LoadHtml(htmlBody)

        Dim nodesToRemove As New List(Of HtmlAgilityPack.HtmlNode)

        For Each node As HtmlAgilityPack.HtmlNode In htmlDoc.DocumentNode.SelectNodes("//a[@href]")
            Dim href As String = node.GetAttributeValue("href", String.Empty)
            If href.Contains("https://teams.microsoft.com/l/meetup-join/") Or href.Contains("https://aka.ms/JoinTeamsMeeting") Then
                ' The grandparent is removed, not the anchor, so the whole block goes; e.g. for p
                ' > span > a, the p is removed.
                nodesToRemove.Add(node.ParentNode.ParentNode)
            End If
        Next

        ' remove any span that contains the separator line of underscores
        For Each spanNode As HtmlAgilityPack.HtmlNode In htmlDoc.DocumentNode.SelectNodes("//span")
            If spanNode.InnerText.Contains("_____________________________") Then
                ' The separator line sits in a span; removing its grandparent takes out the block
                ' around it.
                nodesToRemove.Add(spanNode.ParentNode.ParentNode)
            End If

        Next

        ' remove nodes
        For Each node In nodesToRemove
            node.Remove()
        Next

        ' remove div that has no values
        For Each div As HtmlAgilityPack.HtmlNode In htmlDoc.DocumentNode.SelectNodes("//div")
            If String.IsNullOrEmpty(div.InnerText.Trim()) Then
                nodesToRemove.Add(div)
            End If
        Next

        ' remove paragraph <p>
        Dim pNode As HtmlAgilityPack.HtmlNode = htmlDoc.DocumentNode.SelectNodes("//p").LastOrDefault()
        If pNode IsNot Nothing Then
            nodesToRemove.Add(pNode)
        End If

        ' remove nodes
        For Each node In nodesToRemove
            node.Remove()
        Next

        Return htmlDoc.DocumentNode.OuterHtml
    End Function


    Public Function GetEmail(organiser As Outlook.AddressEntry) As String

        ' Turns an address entry into an SMTP address, or an empty string after showing an error
        ' if the lookup throws.
        Dim email As String = String.Empty

        Try
            ' Getting SMTP address of organizer
            Select Case organiser.AddressEntryUserType
                ' Exchange users give their primary SMTP address; plain SMTP entries give their
                ' address directly.
                Case Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry
                    email = organiser.GetExchangeUser.PrimarySmtpAddress
                Case Outlook.OlAddressEntryUserType.olSmtpAddressEntry
                    email = organiser.Address
                Case Else
                    email = organiser.Address
                    ' For other entry types, an address starting with "/" is replaced by the
                    ' current user's SMTP address from the RDO session, not by an address of this
                    ' entry.
                    If email.StartsWith("/") Then
                        email = OfficeApplications.Outlook.Outlook.RDOSession.CurrentUser.SmtpAddress
                    End If
            End Select

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return email

    End Function

    ''' <summary>
    ''' Check Firm XML so we know whether superdiary orf legacy email flow should be used
    ''' </summary>
    ''' <returns></returns>
    Public Function IsFirmUsingSuperDiary() As Boolean

        ' The current firm XML path is compared on every call; a different path clears the cache
        ' so the lookup runs again for the new path.
        If _firmXMLFilepath <> My.FilePaths.FilePaths.FirmInfoXML.FullName Then
            ' The filename has changed - either because we switched a mailbox or logged into a different XE
            ' In that case, we need to wipe out the stored answer and relook it up as it will be different.
            _firmXMLFilepath = My.FilePaths.FilePaths.FirmInfoXML.FullName
            _isFirmUsingSuperDiary = Nothing
        End If

        If Not _isFirmUsingSuperDiary.HasValue Then
            ' Not yet stored. Either this is the first time we've asked or the filename changed

            Dim oXML As XElement = Nothing

            ' Check Firm XML to see if the Firm is using superdiary
            ' The answer is cached until the firm XML path changes. Edits to the same file are not
            ' re-read.
            If Tools.XML.XML.LoadXMLFile(oXML, My.FilePaths.FilePaths.FirmInfoXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then
                ' A failed load is cached as False too, so a file that appears later at the same
                ' path is not read until the path changes.
                _isFirmUsingSuperDiary = False
            ElseIf oXML.Elements("SuperDiary").Value.ToBoolean Then
                ' The firm is using SuperDiary
                _isFirmUsingSuperDiary = True
            Else
                ' The firm is not using SuperDiary
                _isFirmUsingSuperDiary = False
            End If
        End If

        ' Every branch above sets a value, so .Value never sees Nothing here.
        Return _isFirmUsingSuperDiary.Value

    End Function


    ''' <summary>
    ''' Determine if the current user is a SuperDiary user
    ''' </summary>
    ''' <returns></returns>
    Public Function IsSuperDiaryUser() As Boolean
        ' Returns False when the setting is off, no token is found, or no user info comes back;
        ' exceptions are logged and shown, also returning False.
        Dim bIsSuperDiaryUser As Boolean = False

        ' Exit Function returns the default False before any status form is shown.
        If Not My.AutomationSettings.IsSuperDiaryEnabled Then Exit Function

        Try
            StatusForm.StatusFormShow("Checking for linked account...")

            Dim authToken As String = LeapAuth.GetAuthToken

            If authToken Is Nothing Then
                Exit Try
            End If

            ' Overwrites the module-level list even when the result is Nothing or empty.
            SuperDiaryUserInfo = GetUserInfo(authToken)

            ' Exit Try skips setting the flag, and the Finally still hides the status form.
            If SuperDiaryUserInfo Is Nothing OrElse Not SuperDiaryUserInfo.Any Then
                Exit Try
            End If

            StatusForm.StatusFormHide()

            bIsSuperDiaryUser = True

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return bIsSuperDiaryUser

    End Function

    ''' <summary>
    ''' Saves appointment attachment to SuperDiary
    ''' </summary>
    ''' <param name="appointment"></param>
    ''' <param name="fileByteContent"></param>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    Friend Function SaveAttachmentToSuperDiary(ByVal appointment As LEAPAppointment, ByVal fileByteContent() As Byte, ByVal fileName As String) As Integer

        ' Same upload as the string overload, but the returned id goes through CInt, so a
        ' non-numeric id throws to the caller.
        Dim attachmentId As Integer
        Dim superDiaryService As ISuperDiaryAPIService

        Try

            StatusForm.StatusFormShow("Saving Attachment...")

            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig
            Dim authToken As String = LeapAuth.GetAuthToken

            If authToken Is Nothing Then
                Throw New BrilaTroException("The appointment could not be saved to", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            superDiaryService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            attachmentId = CInt(superDiaryService.UploadAttachment(apiPath, authToken, fileByteContent, fileName))

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return attachmentId

    End Function

    ''' <summary>
    ''' Gets the SuperDiary user info for the given auth token
    ''' </summary>
    ''' <returns></returns>
    Private Function GetUserInfo(authToken As String) As List(Of UserInfo)

        ' Calls the authorization user endpoint directly over HttpWebRequest and returns the
        ' deserialized list, or Nothing on any failure.
        Dim sw As Stopwatch = New Stopwatch()
        Dim apiPath As String = String.Empty
        Dim sent As List(Of UserInfo) = Nothing
        Dim outcome As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try

            sw.Start()

            ' The base URL comes from the DNS config via GetSuperDiaryApiFromConfig, not from
            ' ApiTools as the other calls do.
            apiPath = GetSuperDiaryApiFromConfig()

            If String.IsNullOrEmpty(apiPath) Then
                _logger.Debug($"No SuperDiary api info found from Config")
                Exit Try
            End If

            Dim uri As Uri = New UriBuilder(apiPath).Uri
            ' Only scheme and host are kept, so any port or path in the configured URL is dropped;
            ' a URL with path "/v1" becomes just its scheme and host before "/authorization/user"
            ' is added.
            Dim baseUrl As String = uri.Scheme & Uri.SchemeDelimiter & uri.Host
            ' The token travels in the query string as well as in the headers set by
            ' ApplyDefaultRequestHeaders.
            Dim url As String = $"{baseUrl}{"/authorization/user?access_token="}{authToken}"

            Dim request As HttpWebRequest = HttpWebRequest.CreateHttp(url)
            request.Method = "GET"
            request.ContentType = "application/json"
            ApiRequestHelper.ApplyDefaultRequestHeaders(request, authToken, _tokenService)
            request.UserAgent = "RenmeNia Automation"

            ' The debug line logs the base URL and path only, leaving out the query string that
            ' holds the token.
            _logger.Debug($"GET Request: {baseUrl}/authorization/user")

            Dim responseBody As String
            ' GetResponse throws WebException for non-success statuses; that lands in the Catch
            ' and the result stays Nothing.
            Using response As WebResponse = request.GetResponse
                Using readStream As StreamReader = New StreamReader(response.GetResponseStream())
                    responseBody = readStream.ReadToEnd()
                End Using
            End Using

            ' The Nothing-valued variable serves only as the type template, so the JSON is read as
            ' List(Of UserInfo).
            sent = JsonConvert.DeserializeAnonymousType(responseBody, sent)
            outcome = LEAPFunctionResult.Success

        Catch exInner As Exception
            _logger.Error(exInner)

        Finally
            sw.Stop()
        End Try

        ' Outcome and elapsed time are logged whether the call succeeded or not, because the
        ' stopwatch stops in the Finally.
        _logger.Debug($"GetUserInfo - value: {outcome.ToString} ({sw.Elapsed.ToString})")

        Return sent

    End Function

    Private Function GetSuperDiaryApiFromConfig() As String

        ' Returns the SuperDiaryApiURL of the DNS config record whose ServerType matches the
        ' current user's server, or an empty string when the file fails to load or nothing
        ' matches.
        Dim sent As String = String.Empty
        Dim oXML As XElement = Nothing

        Try

            If Tools.XML.XML.LoadXMLFile(oXML, My.FilePaths.FilePaths.DNSConfigXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then
                Exit Try
            End If

            ' A record must have a SuperDiaryApiURL element and a ServerType equal to the enum
            ' description of My.UserInformation.UserInformation.UserServer.
            Dim configForTheServer = From oRecord In oXML.Elements() Where (oRecord.Elements("SuperDiaryApiURL").FirstOrDefault IsNot Nothing) AndAlso oRecord.Elements("ServerType").Value = Tools.Toolbox.ReturnEnumDescription(My.UserInformation.UserInformation.UserServer)

            If configForTheServer.Any() Then
                ' The Value extension on a sequence gives the first element's value, so when
                ' several records match, the first one wins.
                sent = configForTheServer.Elements("SuperDiaryApiURL").Value
            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return sent

    End Function

    Private Function GetSuperDiaryAuthApiFromConfig() As String

        ' Same matching as GetSuperDiaryApiFromConfig, but for SuperDiaryAuthApiURL.
        Dim sent As String = String.Empty
        Dim oXML As XElement = Nothing

        Try

            If Tools.XML.XML.LoadXMLFile(oXML, My.FilePaths.FilePaths.DNSConfigXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then
                Exit Try
            End If

            ' When no record matches, FirstOrDefault gives Nothing and reading Elements throws;
            ' that is logged, shown as an unexpected error, and an empty string is returned.
            sent = oXML.Elements().Where(Function(oRecord As XElement) (Not IsNothing(oRecord.Elements("SuperDiaryAuthApiURL").FirstOrDefault)) AndAlso oRecord.Elements("ServerType").Value = Tools.Toolbox.ReturnEnumDescription(My.UserInformation.UserInformation.UserServer)).FirstOrDefault.Elements("SuperDiaryAuthApiURL").Value

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return sent


    End Function

    Friend Function PreSaveAppointmentToMatter(ByVal email As String, ByVal calendarName As String, ByVal iCaluId As String, ByVal matterId As String, ByVal matterNumber As String, ByVal appointmentGuid As String, ByVal appointmentTimeZone As String, ByVal subject As String, ByVal startDate As Date, ByVal endDate As Date, ByVal criticaldateId As String, ByVal isBillable As Boolean, ByVal onlineMeetingUrl As String) As Integer

        ' Passes every argument through to the service and converts its result with CInt; there is
        ' no Catch, so errors reach the caller.
        Dim result As Integer

        Try

            StatusForm.StatusFormShow("Saving Appointment to matter...")
            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig()
            Dim authToken As String = LeapAuth.GetAuthToken()

            If authToken Is Nothing Then
                Throw New BrilaTroException("The appointment could not be saved to", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            Dim superDiaryService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            result = CInt(superDiaryService.PreSaveAppointmentToMatter(apiPath, email, calendarName, iCaluId, matterId, matterNumber, appointmentGuid, appointmentTimeZone, subject, startDate, endDate, criticaldateId, isBillable, onlineMeetingUrl, authToken))

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return result

    End Function

    Friend Function PreSaveTaskToMatter(ByVal matterId As String, ByVal matterNumber As String, ByVal todoGuid As String, ByVal clientGuid As String, ByVal leapDueDateXML As String, ByVal precedentName As String, ByVal precedentId As String, ByVal isRemoved As Boolean, ByVal assignedTaskFlag As String, ByVal taskTimeZone As String, ByVal isBillable As Boolean, ByVal subject As String, ByVal startDate As Date?, ByVal ownerEmail As String, ByVal delegationState As Integer) As Integer

        ' Same pass-through as PreSaveAppointmentToMatter; startDate stays nullable all the way to
        ' the service.
        Dim result As Integer

        Try

            StatusForm.StatusFormShow("Saving Task to matter...")

            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig()
            Dim authToken As String = LeapAuth.GetAuthToken()

            If authToken Is Nothing Then
                Throw New BrilaTroException("The appointment could not be saved to", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            Dim superDiaryService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            result = CInt(superDiaryService.PreSaveTaskToMatter(apiPath, matterId, matterNumber, todoGuid, clientGuid, leapDueDateXML, precedentName, precedentId, isRemoved, assignedTaskFlag, taskTimeZone, isBillable, subject, startDate, ownerEmail, delegationState, authToken))

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return result

    End Function

    Friend Function RemoveAppointmentFromMatter(ByVal appointmentGuid As String) As Integer

        ' Returns the Id of the response from RemoveAppointment; exceptions, including a Nothing
        ' response, propagate after the status form hides.
        Dim appointmentId As Integer
        Dim superDiaryService As ISuperDiaryAPIService

        Try
            StatusForm.StatusFormShow("Removing Appointment from matter...")
            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig()
            Dim authToken As String = LeapAuth.GetAuthToken()

            If authToken Is Nothing Then
                Throw New BrilaTroException("The appointment could not be removed. ", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            superDiaryService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            Dim appointmentResponse As SuperDiaryAppointmentResponse = superDiaryService.RemoveAppointment(apiPath, appointmentGuid, True, authToken)
            appointmentId = appointmentResponse.Id

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return appointmentId
    End Function

    Friend Function ChangeAppointmentMatter(ByVal matterId As String, ByVal matterNumber As String, ByVal appointmentGuid As String) As Integer
        ' The service result is converted with CInt; a non-numeric result throws to the caller.
        Dim appointmentId As Integer

        Try
            StatusForm.StatusFormShow("Changing appointment's matter association...")

            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig()
            Dim authToken As String = LeapAuth.GetAuthToken()

            If authToken Is Nothing Then
                Throw New BrilaTroException("The appointment could not be saved to", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            Dim superDiaryService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            appointmentId = CInt(superDiaryService.ChangeMatter(apiPath, matterId, matterNumber, appointmentGuid, authToken))

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return appointmentId
    End Function

    Friend Function RemoveTodoFromMatter(ByVal todoGuid As String) As Integer
        ' Despite the variable name, this holds the Id of the removed task's response.
        Dim appointmentId As Integer
        Dim superDiaryService As ISuperDiaryAPIService

        Try
            StatusForm.StatusFormShow("Removing Task from matter...")
            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig()
            Dim authToken As String = LeapAuth.GetAuthToken()

            If authToken Is Nothing Then
                Throw New BrilaTroException("The task could not be removed. ", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            superDiaryService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            Dim appointmentResponse As SuperDiaryTodoResponse = superDiaryService.RemoveTaskFromMatter(apiPath, todoGuid, authToken)
            appointmentId = appointmentResponse.Id

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return appointmentId

    End Function

    Public Function IsDefaultMailboxAndLinkedEmailTheSame(ownerEmail As String, folder As Integer) As Boolean

        ' Compares the linked owner email with the default mailbox's SMTP address, ignoring case;
        ' a mismatch is thrown inside the Try so the user sees the expected-error dialog and False
        ' is returned.
        Dim result As Boolean = False
        '? Check if the Superdiary Owner Email Address is the same as the default mailbox
        '? If not, Show User Linked Account Screen

        Try
            Dim defaultEmail As String = GetDefaultEmail(folder)

            ' GetDefaultEmail returns an empty string when no account matches, so any non-empty
            ' ownerEmail then counts as a mismatch.
            If ownerEmail.ToLower <> defaultEmail.ToLower Then
                Throw New BrilaTroException(String.Format("The email linked to your account ({0}) does not match your current default data file ({1}). Please make sure your account is linked to an email or set {2} as your default data file.", ownerEmail, defaultEmail, ownerEmail))
            End If

            result = True

        Catch ex1 As BrilaTroException
            _logger.Error(ex1)
            ErrorHandlerUtils.ShowExpectedError(ex1, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return result

    End Function

    Public Function GetDefaultEmail(ByVal folder As Integer) As Object

        ' folder is passed to GetDefaultFolder as is; its store decides which account's SMTP
        ' address is returned.
        Dim ostore As Outlook.Store
        ostore = CType(OfficeApplications.Outlook.Outlook.OutlookApplication.Session.GetDefaultFolder(folder), Outlook.Folder).Store

        Dim sResult As String
        sResult = ""

        ' The first account whose delivery store matches the folder's store gives the address;
        ' with no match the empty string is returned, typed as Object.
        For Each account2 As Outlook.Account In OfficeApplications.Outlook.Outlook.OutlookApplication.Session.Accounts
            If account2.DeliveryStore.StoreID = ostore.StoreID Then
                sResult = account2.SmtpAddress
                Exit For
            End If
        Next

        Return sResult
    End Function

    Public Function IsDefaultMailboxAndLinkedEmailTheSame(folder As Integer) As Boolean
        ' GetLinkedUser has already shown any error, so an empty linked email returns False with
        ' no further message.
        Dim linkedEmail As String = GetLinkedUser(folder)

        If Not String.IsNullOrEmpty(linkedEmail) Then
            Return IsDefaultMailboxAndLinkedEmailTheSame(linkedEmail, folder)
        End If

        Return False

    End Function

    Private Function GetPreviouslyLinkedEmailFromXML(staffId As Guid) As String

        ' Offline fallback: returns the stored email only when ReAuthRequired is false and either
        ' UserLinked or FirmLinked is true.
        Try
            Dim oXML As XElement = Nothing

            If Tools.XML.XML.LoadXMLFile(oXML, My.FilePaths.FilePaths.StaffXML(staffId).FullName, False, 5, True) = LEAPFunctionResult.Failure Then
                Return ""
            End If

            If Not String.IsNullOrEmpty(oXML.Elements("Preferences").Elements("LeapAuth").Value) Then

                ' CBool throws on a missing or empty element; the Catch logs it and the method
                ' returns an empty string.
                Dim isUserLinked As Boolean = CBool(oXML.Elements("Preferences").Elements("LeapAuth").Elements("UserLinked").Value)
                Dim isExternalUserLinked As Boolean = CBool(oXML.Elements("Preferences").Elements("LeapAuth").Elements("FirmLinked").Value)

                If Not CBool(oXML.Elements("Preferences").Elements("LeapAuth").Elements("ReAuthRequired").Value) AndAlso (isUserLinked Or isExternalUserLinked) Then
                    ' ReAuthRequired false = they have valid connection token. They are "good to go" without having to do anything else
                    Return oXML.Elements("Preferences").Elements("LeapAuth").Elements("Email").Value
                End If

            End If

        Catch ex As Exception
            _logger.Error(ex)
            ' No processing needed. Just return an empty value
        End Try

        Return ""

    End Function


    Private Function GetLinkedUser(ByVal folder As Integer) As String

        ' The wait cursor is restored in the Finally on every path.
        Cursor.Current = Cursors.WaitCursor

        Dim sErrorMessage As String = "Unable to continue. Please make sure that the user is linked"

        Try

            ' Connectivity is checked first, so offline the linked email comes from the staff XML
            ' and no token is requested.
            If Not NetworkUtil.CanPingUri() Then

                Dim previouslyLinkedEmail As String = GetPreviouslyLinkedEmailFromXML(My.Staff.Staff.StaffGUID)

                If String.IsNullOrEmpty(previouslyLinkedEmail) Then
                    Throw New Exception(sErrorMessage)
                End If

                Return previouslyLinkedEmail

            End If

            Dim authToken As String = LeapAuth.GetAuthToken

            If String.IsNullOrEmpty(authToken) Then
                Throw New Exception($"{sErrorMessage} and that you are logged in to LEAP")
            End If


            Dim userInfo As LeapAuthUserInfo = LeapAuth.GetUserInfo(authToken)

            ' Only an explicit IsLinked = False shows the link screen; if userInfo or ExternalUser
            ' is Nothing the condition is Nothing, which If treats as not true, so the Else branch
            ' runs.
            If userInfo?.ExternalUser?.IsLinked = False Then
                ' Show the Link Account dialogue so the user can link their account to the firm
                ShowLinkAccountScreen()
            Else
                Return userInfo.ExternalUser.Email
            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        Finally
            Cursor.Current = Cursors.Default

        End Try

        Return ""

    End Function

    Private Sub ShowLinkAccountScreen()

        ' Nothing is displayed here; the account-link XML is saved to the automation output file
        ' path.
        Dim oXMLAccountLink As XElement = OfficeApplications.Outlook.OutlookLeapMarkup.GetAccountLinkXml
        Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oXMLAccountLink)

    End Sub

    Friend Function SubscribeToNotifications(ByVal type As SuperDiary.NotificationSubscriptionType) As Boolean

        ' Unlike the save methods, an empty token is rejected here as well as Nothing.
        Try

            Dim authToken As String = LeapAuth.GetAuthToken
            If String.IsNullOrEmpty(authToken) Then
                Throw New BrilaTroException("Unable to get LeapAuth Token", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            Dim superDiaryApiService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()

            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig

            ' The enum member's name is the type string sent, e.g. Task sends "Task".
            Return superDiaryApiService.SubscribeToNotifications(apiPath, type.ToString(), authToken)


        Catch ex As Exception

            ' As in SubscribedToTaskNotifications, the token exception above is rewrapped here.
            ' Online and offline, ex is kept as the cause.
            If Not NetworkUtil.CanPingUri() Then
                Throw New BrilaTroException("You appear to be working offline." & Environment.NewLine & My.AutomationSettings.ApplicationName & " cannot complete this action.", ex)
            Else
                Throw New BrilaTroException("Unable to subscribe to notifications." & Environment.NewLine & My.AutomationSettings.ApplicationName & " cannot complete this action.", ex)
            End If

        End Try

    End Function

    Private Function GetCreateTypeFromListOfKnownItems(ByVal item As Object) As ItemCreateType?

        Try

            ' Looks up the cached create type for a late-bound Outlook item; Nothing means not
            ' cached, and any failure reading EntryID is logged and also yields Nothing.
            If item IsNot Nothing Then
                ' A linear scan over the dictionary; when nothing matches, FirstOrDefault returns
                ' a pair whose Key is Nothing, which the check below treats as absent.
                Dim o As KeyValuePair(Of String, ItemCreateType) = _outlookItems.Where(Function(s) s.Key = item.EntryID).FirstOrDefault
                If Not String.IsNullOrEmpty(o.Key) Then
                    Return o.Value
                End If

            End If

        Catch ex As Exception
            _logger.Error(ex)
        End Try

        Return Nothing

    End Function

    Private Sub AddEntryIdToList(ByVal item As Object, ByVal createType As ItemCreateType)

        Try
            ' Items with no EntryID are not cached, so they are looked up again on every
            ' IsSuperdiaryItem call.
            If item IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.EntryId) Then
                ' Add throws if the EntryID is already cached; the Catch logs it and the first
                ' entry stays.
                _outlookItems.Add(item.EntryId, createType)
            End If

        Catch ex As Exception
            _logger.Error(ex)
        End Try


    End Sub

    Public Sub RemoveItemFromList(ByVal item As Object)
        Try

            If item IsNot Nothing Then
                ' Removes the item's entry whatever its cached type, so the next IsSuperdiaryItem
                ' call reads the item's properties again.
                Dim o As KeyValuePair(Of String, ItemCreateType) = _outlookItems.Where(Function(s) s.Key = item.EntryID).FirstOrDefault
                If o.Key IsNot Nothing Then
                    _outlookItems.Remove(o.Key)
                End If
            End If

        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    Public Sub RemoveLegacyItemFromList(ByVal item As Object)
        Try
            If item IsNot Nothing Then
                ' Only entries cached as Legacy are removed; entries cached as SuperDiary stay.
                Dim o As KeyValuePair(Of String, ItemCreateType) = _outlookItems.Where(Function(s) s.Key = item.EntryID AndAlso s.Value = ItemCreateType.Legacy).FirstOrDefault

                If o.Key IsNot Nothing Then
                    _outlookItems.Remove(o.Key)
                End If
            End If

        Catch ex As Exception
            _logger.Error(ex)
        End Try


    End Sub

    Public Function IsSuperdiaryItem(ByVal item As Object) As Boolean

        ' Cache first; on a miss the type is read from the item, adjusted by the firm flag, and
        ' cached.
        Dim createType As ItemCreateType? = GetCreateTypeFromListOfKnownItems(item)

        If Not createType.HasValue Then

            Dim itemHelper As New ItemPropertyChecker
            createType = itemHelper.GetItemCreateType(item)

            Dim fi As Boolean = IsFirmUsingSuperDiary()
            Dim iCreateType? As Integer = createType

            ' A Legacy item counts as SuperDiary when the firm uses SuperDiary; e.g. with the firm
            ' flag True, a Legacy item is cached as SuperDiary and the method returns True.
            Dim isL? As Boolean = (iCreateType = ItemCreateType.Legacy)

            If isL Then
                createType = IIf(fi, ItemCreateType.SuperDiary, ItemCreateType.Legacy)
            End If

            ' Add to list so subsequent calls can get value without having to reference property
            AddEntryIdToList(item, createType)

        End If

        ' True only when the final type is SuperDiary; the type cached here is the one after the
        ' firm-flag adjustment.
        Dim bSD? As Boolean = (createType = ItemCreateType.SuperDiary)

        Return bSD

    End Function

    Public Function IsSuperdiaryXML(ByVal oXML As XElement) As Boolean

        ' Elements never returns Nothing; a missing element gives an empty sequence whose Value is
        ' Nothing, so the Else returns False.
        If oXML.Elements("IsSuperDiary") IsNot Nothing AndAlso oXML.Elements("IsSuperDiary").Value IsNot Nothing Then
            Return oXML.Elements("IsSuperDiary").Value.ToBoolean
        Else
            Return False
        End If

    End Function

    ''' <summary>
    '''  to verify whether the user is logged into superdiary
    ''' </summary>
    ''' <returns></returns>
    Function HasUserConsent() As Boolean
        ' Returns False when there is no user info, and also when re-authentication is required
        ' after the consent dialog has been shown, so callers must check again afterwards.
        Dim userInfo As LeapAuthUserInfo = LeapAuth.GetUserInfo(LeapAuth.GetAuthToken())

        If userInfo Is Nothing Then
            Return False
        ElseIf userInfo.ExternalUser?.Reauthentication?.Required Then
            SuperDiary.ShowUserConsent(userInfo.ExternalUser.Reauthentication.Url)
            Return False
        Else
            Return True
        End If
    End Function

    Sub ShowUserConsent(reaAuthenticationUrl As String)
        ' Builds the consent dialog input from a fresh token, the application icon and name, the
        ' login URL from desktop config and the given re-authentication URL.
        Dim uiService As ElriZa.Robin.Facade.UIApplicationFacadeService = New ElriZa.Robin.Facade.UIApplicationFacadeService()

        Dim oInput As New Global.UserConsentInput() With {
            .LeapToken = LeapAuth.GetAuthToken()
        }
        oInput.WindowIcon = My.AutomationSettings.ApplicationIcon
        oInput.WindowTitle = My.AutomationSettings.ApplicationName
        oInput.AuthUri = ApiTools.GetLeapAuthLoginURLFromDesktopConfig()
        oInput.ReAuthenticationUri = reaAuthenticationUrl
        uiService.ShowUserConsentDialog(oInput)

    End Sub

    ''' <summary>
    ''' in case the user disable to be superdiary user
    ''' </summary>
    ''' <param name="appointmentItem"></param>
    Public Sub ConvertSuperdiaryItemToLegacy(appointmentItem As Outlook.AppointmentItem)
        ' Reads the SD_ custom properties through the schema resource, deletes them, and saves the
        ' item again as a legacy appointment carrying the same matter, firm and appointment ids.
        Dim propertyAccessor As New LEAPMAPIPropertyAccessor(My.Resources.SuperDiaryOutlookSchema, appointmentItem.PropertyAccessor)
        If propertyAccessor IsNot Nothing Then
            Dim matterID As String = propertyAccessor.GetCustomPropertyValue("SD_MatterId")
            Dim matternumber As String = propertyAccessor.GetCustomPropertyValue("SD_MatterNo")
            Dim firmGUID As String = propertyAccessor.GetCustomPropertyValue("SD_FirmGuid")
            Dim sdGuid As String = propertyAccessor.GetCustomPropertyValue("SD_AppointmentGuid")
            Dim criticaldateId As String = propertyAccessor.GetCustomPropertyValue("SD_CriticalDateId")
            Dim parsedMatterGuid As Guid = New Guid(matterID)
            Dim parsedFirmGuid As Guid = New Guid(firmGUID)
            Dim parsedAppointmentGuid As Guid = New Guid(sdGuid)

            ' More properties are deleted than read; SD_IsSavedToMatter and SD_NordeDor are
            ' removed without their values being used.
            propertyAccessor.DeleteProperty("SD_MatterId")
            propertyAccessor.DeleteProperty("SD_MatterNo")
            propertyAccessor.DeleteProperty("SD_FirmGuid")
            propertyAccessor.DeleteProperty("SD_AppointmentGuid")
            propertyAccessor.DeleteProperty("SD_IsSavedToMatter")
            propertyAccessor.DeleteProperty("SD_CriticalDateId")
            propertyAccessor.DeleteProperty("SD_NordeDor")


            Dim leapAppointment = New LEAPAppointment(appointmentItem)

            ' New Guid throws on an empty or malformed value, and that happens above, before any
            ' SD_ property is deleted from the item.
            leapAppointment.MatterGUID = parsedMatterGuid
            leapAppointment.FirmGUID = parsedFirmGuid
            leapAppointment.AppointmentGUID = parsedAppointmentGuid
            leapAppointment.CriticalDateID = criticaldateId

            ' The cache entry is dropped before saving so the next IsSuperdiaryItem call reads the
            ' converted item afresh; Dictionary.Remove simply returns False when the key is
            ' absent.
            _outlookItems.Remove(appointmentItem.EntryID)
            leapAppointment.SaveAppointment(False)

        End If

    End Sub

    Friend Function DelegateTodo(ByVal clientGuid As String, ByVal email As String) As Integer

        ' Passes the client guid and email to the service and converts its result with CInt;
        ' errors propagate after the status form hides.
        Dim result As Integer

        Try

            StatusForm.StatusFormShow("Saving Task to matter...")
            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig()
            Dim authToken As String = LeapAuth.GetAuthToken()

            If authToken Is Nothing Then
                Throw New BrilaTroException("The appointment could not be saved to", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            Dim superDiaryService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            result = CInt(superDiaryService.DelegateTodo(apiPath, clientGuid, email, authToken))

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return result

    End Function

    Friend Function UpdateTaskProperties(ByVal matterId As String, ByVal matterNumber As String, ByVal clientGuid As String, ByVal leapDueDateXML As String, ByVal precedentName As String, ByVal precedentId As String, ByVal isBillable As Boolean, Optional ByVal isDelegated? As Boolean = Nothing) As Boolean

        ' isDelegated defaults to Nothing and is passed on unchanged; the service's Boolean result
        ' is returned as is.
        Dim result As Boolean

        Try

            StatusForm.StatusFormShow("Updating task properties..")
            Dim apiPath As String = ApiTools.GetSuperDiaryApiURLFromConfig()
            Dim authToken As String = LeapAuth.GetAuthToken()

            If authToken Is Nothing Then
                Throw New BrilaTroException("The appointment could not be saved to", New BrilaTroException("The AuthToken we got is NOTHING"))
            End If

            Dim superDiaryService As ISuperDiaryAPIService = ServiceLocator.Resolve(Of ISuperDiaryAPIService)()
            result = superDiaryService.UpdateTaskProperties(apiPath, matterId, matterNumber, clientGuid, leapDueDateXML, precedentName, precedentId, isBillable, authToken, isDelegated)

        Finally
            StatusForm.StatusFormHide()

        End Try

        Return result

    End Function


End Module
End Namespace
