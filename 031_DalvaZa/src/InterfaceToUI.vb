' Static entry points that the Outlook add-in calls to open dialogs for sharing documents from
' appointments, tasks and emails, for editing an email's activity time, for changing settings and
' for inserting document links into a task. Each public launcher turns its raw input into a typed
' item, either a SuperDiary API item or a LEAP item, and hands it to a private worker. The workers
' call LaunchOutlookShareDialog, which builds the dialog input, shows the dialog and wraps its
' result with the item's firm, matter and source. After the dialog, attachments are saved and,
' unless plain attachments were chosen, an ObvoLio link is shared. A Nothing result from any
' dialog ends that flow with no changes.
Imports BrilaTro
Imports BrilaTro.SuperDiary
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.OfficeApplications.Outlook.Emails
Imports BrilaTro.OfficeApplications.Outlook.Tasks
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Robin.Facade
Imports ElriZa.Robin.Documents
Imports ElriZa.Services.Interfaces
Imports ElriZa.Services.Utils
Imports ElriZa.Services


''' <summary>
''' Every member is Shared, so the class is used only through its static launchers, and they all log
''' through the one logger below.
''' </summary>
Public NotInheritable Class InterfaceToUI
    Shared _logger As Services.Logging.ILogger = Services.Logging.LoggerFactory.create("InterfaceToUI")

    ''' <summary>
    ''' The input may be a SuperDiaryAPIAppointment itself or something the item must be read out
    ''' of. Any exception is logged and shown to the user instead of reaching Outlook.
    ''' </summary>
    Public Shared Sub LaunchOutlookShareForAppointment(ByVal input As Object)
        Try
            'If outlook appoint is superdiary based
            If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(input) Then
                Dim appointment As SuperDiaryAPIAppointment = Nothing

                ' A SuperDiaryAPIAppointment skips the collection lookup entirely. Any other input
                ' returns quietly when it is Nothing or when the lookup does not report Success.
                If (Not TypeOf input Is SuperDiaryAPIAppointment) AndAlso (input Is Nothing OrElse OutlookMiscellaneous.GetItemFromSuperDiaryApiCollection(input, appointment) <> LEAPFunctionResult.Success) Then Return

                ' This assignment is needed because the guard above never fills appointment for a
                ' direct instance; without it, Nothing would reach LaunchOutlookShare.
                If TypeOf input Is SuperDiaryAPIAppointment Then appointment = input

                LaunchOutlookShare(appointment)
            Else
                Dim appointment As LEAPAppointment = Nothing

                ' The non-SuperDiary path has no shortcut for a direct instance, so every input
                ' goes through GetItemFromCollection.
                If input Is Nothing OrElse OutlookMiscellaneous.GetItemFromCollection(input, appointment) <> LEAPFunctionResult.Success Then Return
                LaunchOutlookShare(appointment)
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Taking AppointmentBase lets SuperDiary and LEAP appointments share one path. This is the
    ''' only worker that passes the item's own Source together with supportsObvoLio True.
    ''' </summary>
    Private Shared Sub LaunchOutlookShare(ByVal appointment As AppointmentBase)
        Dim attachmentData = LaunchOutlookShareDialog(appointment.MatterGUID, appointment.FirmGUID, appointment.IsMatterBased, appointment.Source, supportsObvoLio:=True)
        If attachmentData Is Nothing Then Return
        ' Attachments are saved before the plain-attachments check, so they are saved on both
        ' paths. The returned records are what the ObvoLio share uses.
        Dim documentRecords As List(Of System.Xml.Linq.XElement) = InsertAttachment.SaveAppointmentAttachments(appointment, attachmentData)
        ' Choosing plain attachments stops here, after saving, and no ObvoLio link is shared.
        If attachmentData.AttachmentDocumentOutput.UsePlainAttachments Then
            Tools.StatusForm.StatusFormHide()
            Return
        End If
        ' The convert option is always the fixed string "Original", whatever the dialog's
        ' AllowPDFConversion setting was.
        Dim sConvertOption As String = "Original"
        Dim obvoLioShareData As New ObvoLioShareData()
        obvoLioShareData.DocumentRecords = documentRecords
        obvoLioShareData.ObvoLioDocumentAccessType = attachmentData.AttachmentDocumentOutput.SelectedObvoLioDocumentAccessType
        obvoLioShareData.ConvertOption = sConvertOption
        ObvoLio.Share.ObvoLio.ShareObvoLioLink(appointment, obvoLioShareData)
        ' The status form is hidden only after the ObvoLio share call has returned.
        Tools.StatusForm.StatusFormHide()
    End Sub

    ''' <summary>
    ''' Uses the same two-way resolution as the appointment launcher, with the task types in place
    ''' of the appointment types.
    ''' </summary>
    Public Shared Sub LaunchOutlookShareForTask(ByVal input As Object)
        Try
            If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(input) Then
                Dim task As SuperDiaryAPITask = Nothing

                If (Not TypeOf input Is SuperDiaryAPITask) AndAlso (input Is Nothing OrElse OutlookMiscellaneous.GetItemFromSuperDiaryApiCollection(input, task) <> LEAPFunctionResult.Success) Then Return

                If TypeOf input Is SuperDiaryAPITask Then task = input

                LaunchOutlookShare(task)
            Else
                Dim task As LEAPTask = Nothing

                If input Is Nothing OrElse OutlookMiscellaneous.GetItemFromCollection(input, task) <> LEAPFunctionResult.Success Then Return
                LaunchOutlookShare(task)
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    Private Shared Sub LaunchOutlookShare(ByVal task As TaskBase)
        ' Tasks do not pass supportsObvoLio, so ObvoLio is never offered. The source is
        ' always outToDo.
        Dim attachmentData = LaunchOutlookShareDialog(task.MatterGUID, task.FirmGUID, task.IsMatterBased, LEAPSource.outToDo)
        If attachmentData Is Nothing Then Return
        ' Tasks only save their attachments; no ObvoLio share follows, so there is no
        ' plain-attachments branch.
        InsertAttachment.SaveTaskAttachments(task, attachmentData)
        Tools.StatusForm.StatusFormHide()
    End Sub

    ''' <summary>
    ''' Unlike the appointment and task launchers, this one has no Try/Catch, so exceptions from the
    ''' lookup, the cast or the save propagate to the caller.
    ''' </summary>
    Public Shared Sub LaunchOutlookShareForEmail(ByRef input As Object)
        Dim email As PelvaVik = Nothing

        If OutlookMiscellaneous.GetItemFromCollection(input, email) <> LEAPFunctionResult.Success Then Return

        ' DirectCast throws if the item behind the email is not a MailItem. Its HTML body and
        ' existing ObvoLio ids are passed to the dialog.
        Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = DirectCast(email.MailItem, Microsoft.Office.Interop.Outlook.MailItem)
        ' Of all the callers, only this one fills the HTML body, the current document id and the
        ' attachment record ids. The GUID is turned into text with Convert.ToString.
        Dim attachmentData As AttachmentData = LaunchOutlookShareDialog(email.MatterGUID, email.FirmGUID, email.IsMatterBased, email.Source, supportsObvoLio:=True,
                                                                        htmlBody:=mailItem.HTMLBody, currentDocumentId:=Convert.ToString(email.DocumentGUID), attachmentRecordIds:=email.ObvoLioIds)
        If attachmentData Is Nothing Then _
                Return
        ' The message is added before the save runs, and the StatusFormHide at the end of this
        ' method clears it.
        Tools.StatusForm.StatusFormAddMessage("Saving attachments...")
        Dim documentRecords As List(Of System.Xml.Linq.XElement) = InsertAttachment.SaveEmailAttachments(email, attachmentData)
        If Not attachmentData.AttachmentDocumentOutput.UsePlainAttachments Then
            Dim sConvertOption As String = "Original"
            Dim obvoLioShareData As New ObvoLioShareData()
            obvoLioShareData.DocumentRecords = documentRecords
            obvoLioShareData.ObvoLioDocumentAccessType = attachmentData.AttachmentDocumentOutput.SelectedObvoLioDocumentAccessType
            obvoLioShareData.ConvertOption = sConvertOption
            ObvoLio.Share.ObvoLio.ShareObvoLioLink(email, obvoLioShareData)
        End If
        ' Runs on both the plain and the ObvoLio path, closing the status shown above.
        Tools.StatusForm.StatusFormHide()
    End Sub

    ''' <summary>
    ''' The defaults describe the attach-style share: Attache mode, the "SHARE CORRESPONDENCE"
    ''' title, PDF conversion allowed and ObvoLio off. The function returns Nothing when the dialog
    ''' returns Nothing, and every caller treats that as a stop.
    ''' </summary>
    Private Shared Function LaunchOutlookShareDialog(matterGuid As Guid,
                                                     firmGuid As Guid,
                                                     isMatterBased As Boolean,
                                                     source As LEAPSource,
                                                     Optional supportsObvoLio As Boolean = False,
                                                     Optional htmlBody As String = "",
                                                     Optional currentDocumentId As String = "",
                                                     Optional allowPDFConversion As Boolean = True,
                                                     Optional headerTitle As String = "SHARE CORRESPONDENCE",
                                                     Optional outlookShareMode As OutlookShare.Models.OutlookShareMode = OutlookShare.Models.OutlookShareMode.Attache,
                                                     Optional attachmentRecordIds As List(Of String) = Nothing) As AttachmentData
        Dim uiLocator As UIApplicationFacadeService = New UIApplicationFacadeService()
        ' The service is resolved from the locator on every call and is used only for the ObvoLio
        ' website link.
        Dim obvoLioShareService As IObvoLioShareService = DI.ServiceLocator.Resolve(Of IObvoLioShareService)()
        Dim inputs As OutlookShare.AttachDocumentsInput = New OutlookShare.AttachDocumentsInput() With {
            .Token = BrilaTro.Modules.Auth.LeapAuth.GetAuthToken(),
            .MatterId = matterGuid,
            .UserId = BrilaTro.My.AutomationSettings.UserGuid.ToString(),
            .IsObvoLioAvailable = If(supportsObvoLio, ObvoLio.Share.ObvoLio.IsObvoLioAvailable(), False),
            .ObvoLioWebsiteURL = obvoLioShareService.GetWhatIsObvolioLink(),
            .EmailHtmlBody = htmlBody,
            .CurrentDocumentId = currentDocumentId,
            .AllowPDFConversion = allowPDFConversion,
            .OutlookShareMode = outlookShareMode,
            .HeaderTitle = headerTitle,
            .AttachmentRecordIds = attachmentRecordIds
        }
        ' This sets the window icon and title before the dialog is shown.
        PreprocessInput(inputs)

        ' A delegate to StatusFormHide is handed to the dialog service; when it is invoked is up
        ' to that service.
        Dim attachingDocumentsOutput As OutlookShare.AttachDocumentOutput = uiLocator.ShowOutlookShareDialog(inputs, AddressOf Tools.StatusForm.StatusFormHide)
        If attachingDocumentsOutput Is Nothing Then
            Return Nothing
        End If
        ' The firm GUID, matter GUID and source come from the caller, not from the dialog. The
        ' save routines and the ObvoLio share read them together with the dialog output.
        Dim attachmentData As AttachmentData = New AttachmentData()
        attachmentData.FirmGUID = firmGuid
        attachmentData.MatterGUID = matterGuid
        attachmentData.Source = source
        attachmentData.AttachmentDocumentOutput = attachingDocumentsOutput
        Return attachmentData
    End Function

    ''' <summary>
    ''' Edits the time-recording staff and elapsed time for one email and stores the result on the
    ''' email as AutoTimeOverrides.
    ''' </summary>
    Public Shared Sub LaunchAdvanceActivityProperties(input As Object)
        Try
            Dim uiLocator As New UIApplicationFacadeService
            Dim inputs As New ElriZa.Robin.ActivityProperties.ActivityPropertiesInput

            Dim email As PelvaVik = Nothing
            If OutlookMiscellaneous.GetItemFromCollection(input, email) <> LEAPFunctionResult.Success Then Return
            inputs.AccessToken = BrilaTro.Modules.Auth.LeapAuth.GetAuthToken
            ' Earlier overrides win. With none set, the dialog starts from the current staff
            ' member and the email's time entry, so an entry of 12 minutes opens at 12 minutes for
            ' this user.
            If email.AdvancedActivityProperties Is Nothing Then
                inputs.TimeRecordingStaffId = BrilaTro.My.Staff.Staff.StaffGUID.ToString
                inputs.TimeElapsed = email.TimeEntry.Elapsed
            Else
                inputs.TimeRecordingStaffId = email.AdvancedActivityProperties.TimeRecordingStaffId
                inputs.TimeElapsed = email.AdvancedActivityProperties.TimeElapsed
            End If

            PreprocessInput(inputs)
            Dim activityPropertiesOutput = uiLocator.ShowActivityPropertiesDialog(inputs)
            If activityPropertiesOutput Is Nothing Then Return

            ' The comparison is strictly greater than. With a maximum of 60, 60 minutes passes
            ' silently, while 90.5 minutes asks "bill 90.5 minutes", because TotalMinutes is a
            ' Double. Answering No leaves the earlier overrides in place.
            If activityPropertiesOutput.TimeElapsed.TotalMinutes > BrilaTro.My.OutlookSettings.MaxActivityPropertyTime Then
                Dim result As MsgBoxResult = MsgBox($"Are you sure you are going to bill {activityPropertiesOutput.TimeElapsed.TotalMinutes} minutes for this email?",
                                         MsgBoxStyle.Question + MsgBoxStyle.YesNo, "LEAP")
                If result = MsgBoxResult.No Then Return
            End If
            Dim autoTimeOverrides As AutoTimeOverrides = New AutoTimeOverrides With {.TimeRecordingStaffId = activityPropertiesOutput.TimeRecordingStaffId, .TimeElapsed = activityPropertiesOutput.TimeElapsed}
            ' This replaces any previous overrides on the email. The log records the new time in
            ' seconds.
            email.AdvancedActivityProperties = autoTimeOverrides
            _logger.Info($"AdvancedActivityProperties {activityPropertiesOutput.TimeElapsed.TotalSeconds}")
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Holding Ctrl shows the automation info instead of the settings dialog. Errors on the dialog
    ''' path are only logged, not shown to the user.
    ''' </summary>
    Public Shared Sub LaunchSettings()
        If My.Computer.Keyboard.CtrlKeyDown = True Then
            Tools.Toolbox.ShowAutomationInfo()
        Else
            Try
                Dim currentAction As EmailEvents = OutlookEmail.OutlookActionInProgress(True)
                ' The dialog is not opened at all while an Outlook email action is reported as in
                ' progress.
                If currentAction <> EmailEvents.None Then Return
                Dim uiLocator As New UIApplicationFacadeService

                ' The settings input starts from the stored automation info, and the live Outlook
                ' and RDO sessions are added to it. Unlike the other dialogs, it does not go
                ' through PreprocessInput.
                Dim inputs As ElriZa.Robin.Settings.SettingsInput = BrilaTro.My.AutomationSettings.GetAutomationInfo
                inputs.CurrentOutlookSession = OfficeApplications.Outlook.Outlook.OutlookApplication.Session
                inputs.CurrentRDOSession = Outlook.RDOSession
                inputs.SourceApplication = "Outlook"
                inputs.ShowEnableAutotimeForAttachmentOption = BrilaTro.My.AutomationSettings.TimeTrackingEnabled

                Dim settingsOutput = uiLocator.ShowSettingsDialog(inputs)
                ' Each returned value is written to the stored settings. A Nothing result leaves
                ' every setting unchanged.
                If settingsOutput IsNot Nothing Then
                    BrilaTro.My.OutlookSettings.AutoRouting = settingsOutput.AutoRouting
                    BrilaTro.My.OutlookSettings.CleanContactsAtStartup = settingsOutput.CleanContactsAtStartup
                    BrilaTro.My.OutlookSettings.CleanMatterBasedCache = settingsOutput.CleanMatterBasedCache
                    BrilaTro.My.OutlookSettings.CloseAssignedEmail = settingsOutput.CloseAssignedEmail
                    BrilaTro.My.OutlookSettings.CreateDocumentCompletesTask = settingsOutput.CreateDocumentCompletesTask
                    BrilaTro.My.OutlookSettings.IncludeClientNameInSubject = settingsOutput.IncludeClientNameInSubject
                    BrilaTro.My.OutlookSettings.MoveAssignedEmail = settingsOutput.MoveAssignedEmail
                    BrilaTro.My.OutlookSettings.MoveAssignedTask = settingsOutput.MoveAssignedTask
                    BrilaTro.My.OutlookSettings.UseOutlookAddressBook = settingsOutput.UseOutlookAddressBook
                    BrilaTro.My.OutlookSettings.AssignLeapCategoryToEmails = settingsOutput.AssignLeapCategoryToEmails
                    BrilaTro.My.SuggestedSearchSettings.Enabled = settingsOutput.SuggestMatters
                    BrilaTro.My.SuggestedSearchSettings.IncludeSubject = settingsOutput.IncludeSubject
                    BrilaTro.My.OutlookSettings.EnableAutotimeForAttachments = settingsOutput.EnableAutotimeForAttachments
                    BrilaTro.My.OutlookSettings.MaxActivityPropertyTime = settingsOutput.MaxActivityPropertyTime
                    BrilaTro.My.OutlookSettings.SetCurrentDateToEmails = settingsOutput.SetCurrentDateToEmails
                    BrilaTro.My.OutlookSettings.PreviewMailAutotimeEntryMinSeconds = settingsOutput.PreviewMailAutotimeEntryMinSeconds
                    ' This runs only after all the values above are written, so the refresh sees
                    ' the new settings.
                    Outlook.RefreshAttachmentEvents()

                End If
            Catch ex As Exception
                _logger.Error(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Any dialog input derived from WindowInputBase gets the application's icon and name here.
    ''' Only properties of the passed object are set.
    ''' </summary>
    Private Shared Sub PreprocessInput(ByRef input As ElriZa.Robin.PrismCommon.WindowInputBase)
        input.WindowIcon = BrilaTro.My.AutomationSettings.ApplicationIcon
        input.WindowTitle = BrilaTro.My.AutomationSettings.ApplicationName
    End Sub

    ''' <summary>
    ''' Reuses the share dialog in Embeded mode, with PDF conversion off and the "Insert Document
    ''' Link" title. Here nothing is saved; each selected document becomes a link in the task
    ''' instead.
    ''' </summary>
    Private Shared Sub LaunchOutlookInsertDocument(ByVal task As TaskBase)
        Dim attachmentData = LaunchOutlookShareDialog(task.MatterGUID, task.FirmGUID, task.IsMatterBased, LEAPSource.outToDo, allowPDFConversion:=False,
                                                      headerTitle:="Insert Document Link", outlookShareMode:=OutlookShare.Models.OutlookShareMode.Embeded)
        If attachmentData Is Nothing Then Return

        Dim linkService As IDocumentLinkService = ServiceLocator.Resolve(Of IDocumentLinkService)()

        ' Each selected record turns into one inserted link, in the order the dialog returned
        ' them, and an empty selection inserts nothing.
        For Each docRecord As System.Xml.Linq.XElement In attachmentData.AttachmentDocumentOutput.Attachments
            ' The matter GUID comes from the AttachmentData, which holds the task's own matter
            ' GUID passed in above.
            Dim documentLink = linkService.GetDocumentLink(docRecord, attachmentData.MatterGUID.ToString())
            OutlookTask.InsertLink(task.TaskItem, documentLink.LinkName, documentLink.LinkUrl)
        Next
    End Sub

    ''' <summary>
    ''' Inserts links to the selected documents into a task
    ''' </summary>
    ''' <param name="input">The task, or the collection holding the task, that the document links are inserted into</param>
    Public Shared Sub LaunchOutlookInsertDocumentForTask(ByVal input As Object)
        ' Input is resolved as in LaunchOutlookShareForTask, and exceptions are logged and shown
        ' to the user.
        Try
            If BrilaTro.SuperDiary.SuperDiary.IsSuperdiaryItem(input) Then
                Dim task As SuperDiaryAPITask = Nothing

                If (Not TypeOf input Is SuperDiaryAPITask) AndAlso (input Is Nothing OrElse OutlookMiscellaneous.GetItemFromSuperDiaryApiCollection(input, task) <> LEAPFunctionResult.Success) Then Return

                If TypeOf input Is SuperDiaryAPITask Then task = input

                LaunchOutlookInsertDocument(task)
            Else
                Dim task As LEAPTask = Nothing

                If input Is Nothing OrElse OutlookMiscellaneous.GetItemFromCollection(input, task) <> LEAPFunctionResult.Success Then Return
                LaunchOutlookInsertDocument(task)
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub
End Class
