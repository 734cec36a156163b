' Wraps an Outlook appointment item and keeps its matter link, firm, time zone, removal state and
' identifiers in named custom properties read and written through m_oLEAPProperty, which the
' constructor must create before any of those properties is touched. When the item is written or
' sent while linked to a matter, ProcessAppointment runs at most once per instance: it collects
' attendees and then writes XML request files that depend on whether the organiser is the
' logged-in user. Added attachments are either uploaded and recorded by id or, when the server
' cannot be resolved, kept as local file paths. SetMatterBasedDetail and RemoveFromMatter change
' or clear the matter link and write a RemoveFromMatter message when a link is dropped.
Imports System.ServiceModel
Imports ElriZa.Content
Imports ElriZa.LeapEventsService.Common
Imports ElriZa.Services
Imports ElriZa.Services.Configuration
Imports ElriZa.Services.Contracts.Enums
Imports ElriZa.Services.DI
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Logging
Imports ElriZa.Services.SuperDiary

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Newtonsoft.Json.Linq
Imports ElriZa.Services.Contracts.PipeCommunication
Imports ElriZa.Services.Communication
Imports BrilaTro.OfficeApplications.Outlook


Public Class SuperDiaryAPIAppointment
    Inherits AppointmentBase
    ''' <summary>
    ''' Rebuilt by PopulateSuperDiaryAttendeesList as the Subscribers entries followed by the
    ''' Attendees entries.
    ''' </summary>
    Public Property SuperdiaryAttendees As List(Of EmailAddress) = Nothing
    ''' <summary>
    ''' PopulateSuperDiaryAttendeesList appends to this list without clearing it, while
    ''' ShowSubscribersAndAttendeesDialog replaces it with every current recipient.
    ''' </summary>
    Public Property Attendees As List(Of EmailAddress) = Nothing
    Public Property Subscribers As List(Of EmailAddress) = Nothing
    Public Overrides Property LEAPContacts As LEAPAddressBook
    Private Const PROPERTY_NAME_SD_APPOINTMENTTIMEZONE As String = "SD_AppointmentTimeZone"
    ''' <summary>
    ''' Kept in a custom property on the item, so the value survives with the appointment rather
    ''' than with this wrapper; both writers fill it from GetTimeZone.
    ''' </summary>
    Public Property AppointmentTimeZone As String
        Get
            Return m_oLEAPProperty.GetCustomPropertyValue(PROPERTY_NAME_SD_APPOINTMENTTIMEZONE)
        End Get
        Set(ByVal value As String)
            m_oLEAPProperty.SetValue(PROPERTY_NAME_SD_APPOINTMENTTIMEZONE, value)
        End Set
    End Property
    Private _matterNum As String = Nothing
    ''' <summary>
    ''' A non-empty stored matter file number wins over the in-memory field: stored "M-12" gives
    ''' "M-12"; stored empty with _matterNum "X" gives "X".
    ''' </summary>
    Public Property MatterNum As String
        Get
            Return CStr(IIf(String.IsNullOrEmpty(MatterFileNumber), _matterNum, MatterFileNumber.ToString()))
        End Get
        Set(ByVal value As String)
            _matterNum = value
        End Set
    End Property
    ''' <summary>
    ''' Empty or absent text reads as False; otherwise the stored text, written by CStr as "True" or
    ''' "False", is parsed back with CBool.
    ''' </summary>
    Public Property IsSavedToMatter As Boolean
        Get
            If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("SD_IsSavedToMatter")) Then
                Return False
            Else
                Return CBool(m_oLEAPProperty.GetCustomPropertyValue("SD_IsSavedToMatter"))
            End If
        End Get
        Set(ByVal value As Boolean)
            m_oLEAPProperty.SetValue("SD_IsSavedToMatter", CStr(value))
        End Set
    End Property
    ''' <summary>
    ''' Returns Guid.Empty when there is no accessor or reading fails (after logging and showing an
    ''' error); the constructor relies on that Empty value to decide whether to create a new
    ''' identifier.
    ''' </summary>
    Public Property AppointmentGuid As Guid
        Get
            Dim apptGuid As Guid = New Guid()
            Try
                If m_oLEAPProperty IsNot Nothing Then
                    apptGuid = m_oLEAPProperty.GetCustomPropertyValue("SD_AppointmentGuid").ToGuid()
                End If
            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try
            Return apptGuid
        End Get
        Set(ByVal value As Guid)
            m_oLEAPProperty.SetValue("SD_AppointmentGuid", value.ToString())
        End Set
    End Property
    ''' <summary>
    ''' Any read failure is logged, shown to the user, and reported as an empty string rather than
    ''' thrown.
    ''' </summary>
    Public Overrides Property MatterFileNumber As String
        Get
            Dim sMatterNo As String = String.Empty
            Try
                sMatterNo = m_oLEAPProperty.GetCustomPropertyValue("SD_MatterNo")
            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try
            Return sMatterNo
        End Get
        Set(ByVal value As String)
            m_oLEAPProperty.SetValue("SD_MatterNo", value)
        End Set
    End Property
    ''' <summary>
    ''' The setter stores Boolean.ToString ("True"), which matches here only because the read value
    ''' is lower-cased before comparison; a failed read is logged, shown, and treated as False.
    ''' </summary>
    Public Property IsRemoved As Boolean
        Get
            Dim result = False
            Try
                If m_oLEAPProperty.GetCustomPropertyValue("SD_IsRemoved").ToString().ToLower() = "true" Then
                    result = True
                End If
            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try
            Return result
        End Get
        Set(ByVal value As Boolean)
            m_oLEAPProperty.SetValue("SD_IsRemoved", value.ToString)

        End Set
    End Property

    <System.ComponentModel.Description("Flag to determine if this is a Appointment based email")>
    <System.ComponentModel.Category("Front End")>
    Public Overrides ReadOnly Property IsMatterBased As Boolean
        Get
            If IsNothing(m_oLEAPProperty) = False Then
                Return (MatterGUID <> Guid.Empty)
            Else
                Return False
            End If
        End Get
    End Property

    <System.ComponentModel.Description("The LEAP Matter ")>
    <System.ComponentModel.Category("Front End")>
    Public Overrides Property MatterGUID As Guid
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("SD_MatterId").ToGuid()
            Else
                Return Guid.Empty
            End If
        End Get
        Set(value As Guid)
            m_oLEAPProperty.SetValue("SD_MatterId", value.ToString())
        End Set
    End Property

    Public Overrides Property Source As LEAPSource
        Get
            Return LEAPSource.NordeDor
        End Get
        Set(value As LEAPSource)
            ' The source is fixed to NordeDor and cannot be assigned.
            Throw New NotSupportedException()
        End Set
    End Property

    Private _offlineAttachments As List(Of GalneliaAttachmentItem)
    ''' <summary>
    ''' Stays Nothing until the first offline attachment is recorded by AddGalneliaAttachment.
    ''' </summary>
    Public ReadOnly Property OfflineAttachments As Object
        Get
            Return _offlineAttachments
        End Get
    End Property

    ''' <summary>
    ''' An empty result here makes the constructor mark the item as not a critical-date appointment.
    ''' </summary>
    Public Property CriticalDateId As String
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("SD_CriticalDateId")
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            m_oLEAPProperty.SetValue("SD_CriticalDateId", value.ToString())
        End Set
    End Property

    ''' <summary>
    ''' Both writers assign the integer 1, which VB converts to the text "1" for storage.
    ''' </summary>
    Public Property SuperdiaryNordeDorFlag As String
        Get
            Return m_oLEAPProperty.GetCustomPropertyValue("SD_NordeDor")
        End Get
        Set(value As String)
            m_oLEAPProperty.SetValue("SD_NordeDor", value)
        End Set
    End Property

    <System.ComponentModel.Description("The GUID for the firm for which the appointment is assigned")>
    <System.ComponentModel.Category("Front End")>
    Public Overrides Property FirmGUID As Guid
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return m_oLEAPProperty.GetCustomPropertyValue("SD_FirmGuid").ToGuid()
            Else
                Return Guid.Empty
            End If

        End Get
        Set(value As Guid)
            m_oLEAPProperty.SetValue("SD_FirmGuid", value.ToString())
        End Set
    End Property

    Public Property CalendarName As String
        Get
            If Not IsNothing(m_oLEAPProperty) Then
                Return Me.m_oLEAPProperty.GetCustomPropertyValue("SD_CalendarName")
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            m_oLEAPProperty.SetValue("SD_CalendarName", value.ToString)
        End Set
    End Property
    ''' <summary>
    ''' Filled lazily from the user's instance GUID by SendAddToAppointmentListMessage when still
    ''' empty.
    ''' </summary>
    Public Property InstanceGuid As String

    Private Property MessageQueue As New Queue(Of XElement)()

    ''' <summary>
    ''' The accessor is built from the item's PropertyAccessor right after the item is assigned, so
    ''' every custom-property wrapper works only from this point. Matter, firm, flag, time zone and
    ''' category are written only when matterId is given; New Guid throws FormatException if
    ''' matterId is not GUID text. MatterNum is always taken from matterNo.
    ''' </summary>
    Public Sub New(apptItem As Object, matterId As String, matterNo As String, criticalDateId As String)
        AppointmentItem = apptItem
        m_oLEAPProperty = New LEAPMAPIPropertyAccessor(My.Resources.SuperDiaryOutlookSchema, _appointmentItem.PropertyAccessor)
        If Not String.IsNullOrEmpty(matterId) Then
            MatterGUID = New Guid(matterId)
            FirmGUID = My.AutomationSettings.FirmGUID
            SuperdiaryNordeDorFlag = 1
            AppointmentTimeZone = GetTimeZone()
            AppointmentItem.Categories = "LEAP"
        End If
        If Not String.IsNullOrEmpty(matterId) Then
            MatterFileNumber = matterNo
        End If
        MatterNum = matterNo
        If Not String.IsNullOrEmpty(criticalDateId) Then
            Me.CriticalDateId = criticalDateId
        End If
        ' IsCriticalDateAppointment defaults to True and is cleared only when neither the stored
        ' property nor the argument supplies an id.
        If Me.CriticalDateId = "" Then
            IsCriticalDateAppointment = False
        End If
        _superDiaryAttachments = New List(Of AttachmentItem)()
        Attendees = New List(Of EmailAddress)()
        Subscribers = New List(Of EmailAddress)()
        ' An item that already carries a stored GUID keeps it; otherwise a fresh one is generated
        ' and persisted on the item.
        If AppointmentGuid = Guid.Empty Then
            AppointmentGuid = Guid.NewGuid()
        End If
        LEAPContacts = New LEAPAddressBook(Me)

        If Not IsNothing(Me.TimeEntry) AndAlso (Not Me.TimeEntry.IsRunning) Then
            Me.TimeEntry.Start()
        End If
    End Sub
    ''' <summary>
    ''' Initialised per instance before the constructor body runs, so the property getters can log
    ''' during construction.
    ''' </summary>
    Dim _logger As ILogger = LoggerFactory.Create(Of SuperDiaryAPIAppointment)()
    Private _leapAppointment As ElriZa.Services.SuperDiary.Appointment = Nothing
    Private _superDiaryAPIAppointmentId As Integer = 0
    Private _superDiaryAttachments As List(Of AttachmentItem) = Nothing
    ''' <summary>
    ''' This flag and m_isAppointmentWritten together ensure only the first of a send or a write
    ''' triggers ProcessAppointment.
    ''' </summary>
    Private m_isAppointmentSent As Boolean = False
    Public Property SaveUsingSuperDiary As Boolean = True
    Public Property IsNew As Boolean = False
    Private m_isAppointmentWritten As Boolean = False
    Public Property IsCriticalDateAppointment As Boolean = True
    Public Property OrganiserEmail As String = Nothing
    Public Property OrganiserName As String = Nothing
    Public Property OrganiserStaffId As String = Nothing
    ''' <summary>
    ''' Closes the inspector with olDiscard on a new thread and returns without waiting for it to
    ''' finish.
    ''' </summary>
    Private Sub CloseWin()
        Dim work As New Threading.ThreadStart(
            Sub()
                AppointmentItem.Close(OlInspectorClose.olDiscard)
            End Sub
            )
        Dim backgroundThread As New Threading.Thread(work)
        backgroundThread.Start()
    End Sub

    ''' <summary>
    ''' Adds one update message and then drains the queue, writing each message to the same
    ''' automation output file, so a later message overwrites an earlier one at that path.
    ''' </summary>
    Private Sub EnqueueSuperdiaryAppointmentMessage()
        MessageQueue.Enqueue(OutlookLeapMarkup.GetSuperDiaryAPIAppointmentXML(Me, ElriZaActions.UpdateAppointment))

        Do While MessageQueue.Count <> 0
            Dim messageToProcess = MessageQueue.Dequeue()
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, messageToProcess)

        Loop

    End Sub
    ''' <summary>
    ''' Attendees are gathered and meeting links and ids applied before any message is built.
    ''' Messages are written only when the organiser's address matches the logged-in user's linked
    ''' email: with SaveUsingSuperDiary, new items get an update message and every item gets a
    ''' CreateAppointment add-to-list message; otherwise only the update message. The result is
    ''' always True and Cancel is never changed.
    ''' </summary>
    Private Function ProcessAppointment(ByRef Cancel As Boolean) As Boolean
        PopulateSuperDiaryAttendeesList()
        ObvoLio.Share.ObvoLio.ProcessObvolioLinks(Me)
        SetMeetingIdIfTeamsMeeting(DirectCast(Me.m_oAppointmentItem, Microsoft.Office.Interop.Outlook.AppointmentItem))
        SetMeetingIdIfZoomMeeting(DirectCast(Me.m_oAppointmentItem, Microsoft.Office.Interop.Outlook.AppointmentItem))
        Dim loggedinuser = OutlookLeapMarkup.IsLinkedEmailOfLoggedInUserSameAsOutlookEmail(SuperDiary.SuperDiary.GetOrganiser(CType(AppointmentItem, Microsoft.Office.Interop.Outlook.AppointmentItem), Me).Address)
        If loggedinuser Then
            If SaveUsingSuperDiary = True Then
                If IsNew = True Then
                    EnqueueSuperdiaryAppointmentMessage()
                End If
                SendAddToAppointmentListMessage(ElriZaActions.CreateAppointment)
                Return True
            Else
                EnqueueSuperdiaryAppointmentMessage()
                Return True
            End If
        Else
            Return True
        End If

    End Function



    ''' <summary>
    ''' Runs only for matter-linked items and only if neither the send nor the write path has
    ''' already processed this instance.
    ''' </summary>
    Private Sub m_oAppointment_Send(ByRef Cancel As Boolean)
        If MatterGUID <> Guid.Empty AndAlso Not m_isAppointmentWritten And Not m_isAppointmentSent Then
            If ProcessAppointment(Cancel) Then
                m_isAppointmentSent = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirror of the send handler; whichever path runs first sets its flag and blocks the other.
    ''' </summary>
    Private Sub m_oAppointment_Write(ByRef Cancel As Boolean)
        If MatterGUID <> Guid.Empty AndAlso Not m_isAppointmentSent And Not m_isAppointmentWritten Then
            If ProcessAppointment(Cancel) Then
                m_isAppointmentWritten = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' An empty temporary path skips the attachment. A file whose name matches an already uploaded
    ''' attachment is not uploaded again. When the server cannot be resolved, the name and temporary
    ''' path are kept as an offline attachment instead; other exceptions are not caught here.
    ''' </summary>
    Private Sub m_oAppointment_Attachment_Add(Attachment As Microsoft.Office.Interop.Outlook.Attachment)
        Dim temporaryFilePath = GetTemporaryFilePath(Attachment)

        If Not String.IsNullOrWhiteSpace(temporaryFilePath) Then
            Dim Content As Byte() = IO.File.ReadAllBytes(temporaryFilePath)
            Dim newAttachment = _superDiaryAttachments.Where(Function(attach) attach.Name = Attachment.FileName).FirstOrDefault()
            Try
                If IsNothing(newAttachment) Then

                    Dim id = SuperDiary.SuperDiary.SaveAttachmentToSuperDiary(Attachment.FileName, Content)
                    AddSuperdiaryAttachment(id, Attachment.FileName)
                End If

            Catch ex As BrilaTroUnableToResolveServerException
                _logger.Debug(ex)
                AddGalneliaAttachment(Attachment.FileName, temporaryFilePath)
            End Try
        End If
    End Sub

    Private Sub AddSuperdiaryAttachment(id As String, fileName As String)
        Dim attachment As AttachmentItem = New AttachmentItem With {.Id = id, .Name = fileName, .Type = AttachmentType.Appointment}
        If Not IsNothing(attachment) Then
            _superDiaryAttachments.Add(attachment)
        End If
    End Sub

    ''' <summary>
    ''' Creates the offline list on first use, so OfflineAttachments is Nothing until an upload has
    ''' failed at least once.
    ''' </summary>
    Private Sub AddGalneliaAttachment(fileName As String, filePath As String)
        If _offlineAttachments Is Nothing Then
            _offlineAttachments = New List(Of GalneliaAttachmentItem)()
        End If
        Dim galneliaItem As GalneliaAttachmentItem = New GalneliaAttachmentItem With {.Name = fileName, .FilePath = filePath}
        _offlineAttachments.Add(galneliaItem)
    End Sub

    ''' <summary>
    ''' Recipients whose Type is 0 are skipped; the rest contribute an address read from a MAPI
    ''' property on the recipient plus its display name. Any exception is only logged, which can
    ''' leave Attendees partly filled and SuperdiaryAttendees unchanged.
    ''' </summary>
    Private Sub PopulateSuperDiaryAttendeesList()
        Try

            For Each Attendee As Recipient In AppointmentItem.Recipients
                If Not Attendee.Type = 0 Then
                    Dim attendeePropertyAccessor As Microsoft.Office.Interop.Outlook.PropertyAccessor = Attendee.PropertyAccessor
                    Attendees.Add(New EmailAddress() With {.Address = attendeePropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E").ToString(),
                                       .Name = Attendee.Name})
                End If

            Next
            SuperdiaryAttendees = Subscribers.Concat(Attendees).ToList
        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Subscribers is replaced only when the dialog returns OK; cancelling keeps the previous
    ''' selection.
    ''' </summary>
    Public Sub ShowSubscribersDialog(Optional bShowError As Boolean = True)
        Try

            Using form As fSelectSubscribers = New fSelectSubscribers(Subscribers)

                If form.ShowDialog() = DialogResult.OK Then
                    Subscribers = form.SelectedEmails
                End If
            End Using

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub
    ''' <summary>
    ''' Includes every recipient regardless of type, and uses the address as the name when the name
    ''' is empty.
    ''' </summary>
    Private Function GetRecipients() As List(Of EmailAddress)
        Dim _recipients As New List(Of EmailAddress)
        For Each Attendee As Recipient In _appointmentItem.Recipients
            Dim email As New EmailAddress()
            email.Address = Attendee.Address
            email.Name = IIf(String.IsNullOrEmpty(Attendee.Name), Attendee.Address, Attendee.Name)
            _recipients.Add(email)
        Next
        Return _recipients
    End Function
    Public Sub ShowSubscribersAndAttendeesDialog()

        Attendees = GetRecipients()
        Using form As New fViewAssigneeSubscribers(Attendees, Subscribers, False)
            form.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' Passes the current matter GUID as text to the parameterised overload.
    ''' </summary>
    Public Overloads Sub AddOnlineMeeting()
        AddOnlineMeeting(MatterGUID.ToString)
    End Sub
    Public Overloads Sub UpdateOnlineMeeting()
        UpdateOnlineMeeting(MatterGUID.ToString)
    End Sub
    ''' <summary>
    ''' Remembers the previous matter before overwriting it. FirmGUID becomes Guid.Empty when
    ''' unlinking and the configured firm otherwise. Unlinking from a previously linked matter (A to
    ''' Empty) writes a RemoveFromMatter message immediately. The address book is rebuilt only when
    ''' linking. IsSavedToMatter is set True even when unlinking, which RemoveFromMatter then
    ''' undoes. Any failure is rethrown wrapped in BrilaTroException.
    ''' </summary>
    Friend Sub SetMatterBasedDetail(ByVal oMatterGUID As Guid, ByVal matterFilenumber As String)
        Try
            If (oMatterGUID <> Guid.Empty AndAlso IsRemoved) Then
                m_oLEAPProperty.DeleteProperty("SD_IsRemoved")
            End If

            PreviousMatterGUID = Me.MatterGUID
            AppointmentTimeZone = GetTimeZone()
            Me.FirmGUID = IIf(oMatterGUID = Nothing, oMatterGUID, My.AutomationSettings.FirmGUID)
            Me.MatterGUID = oMatterGUID
            Me.MatterFileNumber = matterFilenumber
            SuperdiaryNordeDorFlag = 1
            If oMatterGUID = Nothing And PreviousMatterGUID <> Nothing Then
                Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, OutlookLeapMarkup.GetSuperDiaryAPIAppointmentXML(Me, ElriZaActions.RemoveFromMatter))
            End If

            m_oAppointmentItem.Mileage = m_oAppointmentItem.Mileage
            If oMatterGUID <> Guid.Empty Then
                LEAPContacts = New LEAPAddressBook(Me)
            End If

            IsSavedToMatter = True
            m_oAppointmentItem.Categories = "LEAP"
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

    End Sub
    ''' <summary>
    ''' After confirmation, clears the matter link and deletes the saved flag so IsSavedToMatter
    ''' reads False; IsRemoved is recorded only for items that already have an EntryId.
    ''' </summary>
    Public Sub RemoveFromMatter()
        If (MsgBox(String.Format("Remove this Appointment from Matter '{0}' ?", Me.MatterFileNumber), MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName) = MsgBoxResult.Yes) Then
            Me.SetMatterBasedDetail(Guid.Empty, String.Empty)
            RemoveProperty("SD_IsSavedToMatter")
            If Not String.IsNullOrEmpty(AppointmentItem.EntryId) Then
                IsRemoved = True
            End If

        End If
    End Sub
    Public Sub RemoveProperty(propertyName As String)
        m_oLEAPProperty.DeleteProperty(propertyName)
    End Sub
    ''' <summary>
    ''' CreateAppointment needs an auth token and throws without one; the matter actions build an
    ''' action message; other actions throw. The file goes into the AppointmentSend directory, named
    ''' from the message's AppointmentId element with a date-time suffix.
    ''' </summary>
    Public Sub SendAppointmentXMLToGalnelia(ByVal action As ElriZaActions)
        Dim xmlToSave As XElement
        Select Case action
            Case ElriZaActions.CreateAppointment
                Dim authToken = Modules.Auth.LeapAuth.GetAuthToken()
                If authToken Is Nothing Then
                    Throw New BrilaTroException("Unable to get LEAP Auth token. Please make sure LEAP is running.", New BrilaTroException("The AuthToken we got is NOTHING"))
                End If
                xmlToSave = OutlookLeapMarkup.CreateSuperdiaryApiAppointmentXML(Me, authToken, action)
            Case ElriZaActions.ChangeMatter, ElriZaActions.RemoveFromMatter, ElriZaActions.AssignAppointmentToMatter
                xmlToSave = OutlookLeapMarkup.CreateSuperdiaryAPIAppointmentActionXML(Me, action)
            Case Else
                Throw New NotSupportedException("Action is not supported")

        End Select
        Tools.XML.XML.SaveXML(New System.IO.FileInfo(Tools.FileSystem.FileSystem.ConstructFileName(My.DirectoryPaths.DirectoryPaths.AppointmentSend.FullName, xmlToSave.<AppointmentId>.Value, ".xml", Tools.FileSystem.FileSystem.FileNameSuffix.DateTime)).FullName, xmlToSave)
    End Sub
    ''' <summary>
    ''' Each message gets a new GUID that serves both as its id and as its request file name, so two
    ''' messages never share a file. A missing auth token throws before anything is written.
    ''' </summary>
    Public Sub SendAddToAppointmentListMessage(appointmentAction As ElriZaActions)
        Dim messageId = Guid.NewGuid.ToString
        Dim authToken = Modules.Auth.LeapAuth.GetAuthToken()
        If authToken Is Nothing Then
            Throw New BrilaTroException("Unable to get LEAP Auth token. Please make sure LEAP is running.", New BrilaTroException("The AuthToken we got is NOTHING"))
        End If
        If String.IsNullOrEmpty(InstanceGuid) Then
            InstanceGuid = My.UserInformation.UserInformation.InstanceGUID.ToString()
        End If
        Dim xml = OutlookLeapMarkup.GetAddToListAppointmentXml(messageId, InstanceGuid, authToken, Me, appointmentAction)
        Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.RequestXML(messageId).FullName, xml)

        ' On a move between two different matters, a second RemoveFromMatter message is built
        ' with its own message id and written to its own request path. Comparing a Guid with
        ' Nothing compares it with Guid.Empty.
        If MatterGUID <> Nothing And PreviousMatterGUID <> Nothing And MatterGUID <> PreviousMatterGUID Then
            messageId = Guid.NewGuid.ToString
            xml = OutlookLeapMarkup.GetAddToListAppointmentXml(messageId, InstanceGuid, authToken, Me, ElriZaActions.RemoveFromMatter)
            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.RequestXML(messageId).FullName, xml)
        End If
    End Sub

    ''' <summary>
    ''' Gets the timezone to sent the api to superdiary
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTimeZone() As String
        ' Returns the local machine's system time zone identifier, not a UTC offset.
        Return TimeZoneInfo.Local.Id
    End Function

    ''' <summary>
    ''' The item is saved first and the request goes out only if Outlook reports it as saved; errors
    ''' are logged and shown, and the status form is hidden on every path.
    ''' </summary>
    Public Sub SendToTeams()
        Try
            AppointmentItem.Save()
            If m_oAppointmentItem.Saved Then
                Dim service As ILeapCommunicationService = ServiceLocator.Resolve(Of LeapCommunicationServiceFactory)().Resolve(CommunicationServiceType.Default)
                Dim request = New TeamsSendDocumentRequest(Me.AppointmentGuid, Me.MatterGUID)
                service.SendMessage(request.ToString)
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            Tools.StatusForm.StatusFormHide()
        End Try

    End Sub

    ''' <summary>
    ''' To retrieve the location Of the temporary file.
    ''' </summary>
    ''' <returns></returns>
    Private Function GetTemporaryFilePath(attachment As Microsoft.Office.Interop.Outlook.Attachment) As String
        ' Failure yields an empty string, which the attachment handler treats as nothing to
        ' process.
        Dim tempPath As String
        Try
            tempPath = attachment.GetTemporaryFilePath()
        Catch ex As Exception
            _logger.Error(ex)
            tempPath = ""
        End Try
        Return tempPath
    End Function


End Class
