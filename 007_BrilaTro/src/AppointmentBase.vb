' Stores meeting, billing and time-entry settings as named custom properties on an Outlook
' appointment, and keeps an online-meeting record in step with that appointment through
' ObvoLioIntegratorApiMeetingService. AppointmentItem must be set first, because its setter builds
' the m_oLEAPProperty accessor that every stored property reads and writes. AddOnlineMeeting and
' UpdateOnlineMeeting follow the same path. Each gathers organiser, locations, attendees and
' schedule through GetMeetingInfo, gets a token and a base URL from the DNS config file, and calls
' the service. AddOnlineMeeting also saves the returned IDs onto the item. The SetMeetingIdIf
' methods instead detect meetings made elsewhere, from a MAPI property or the Location text, and
' record only the provider and its key.
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services
Imports ElriZa.Services.Utils
Imports System.IO

Partial Public MustInherit Class AppointmentBase
    Implements IMatterContactsOutlookItem

    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("AppointmentBase")
    ''' <summary>
    ''' Set to True when the matter has no cards and the contact book is cleared. Reset to False
    ''' when ShowContactDialog builds a new book.
    ''' </summary>
    Private _reloadAddressBook As Boolean = False

#Region "Property Variables"
    ''' <summary>
    ''' Late-bound copy of the current item. The members below call Subject, Location, Recipients
    ''' and GetOrganizer through it.
    ''' </summary>
    Protected m_oAppointmentItem As Object = Nothing
    ''' <summary>
    ''' Reader and writer for the named custom properties. It stays Nothing until AppointmentItem is
    ''' given an item with a PropertyAccessor, so every stored property below needs that set first.
    ''' </summary>
    Protected m_oLEAPProperty As LEAPMAPIPropertyAccessor = Nothing

    ''' <summary>
    ''' Provider names written into OnlineProvider when a meeting of that kind is detected on the
    ''' item.
    ''' </summary>
    Protected m_msTeamsProviderName As Object = "msteams"
    Protected m_zoomProviderName As Object = "zoom"
#End Region


#Region "Properties"

    ''' <summary>
    ''' Nothing here gives Guid.Empty, so an unset value compares equal to the empty GUID.
    ''' </summary>
    Friend Property PreviousMatterGUID As Guid = Nothing
    Friend Property PreviousLEAPGUID As Guid = Nothing
    Dim m_dateOpened As Nullable(Of Date) = Nothing
    ''' <summary>
    ''' Cache for IsTimeRecordedMatter. Nothing means the value has not been computed yet.
    ''' </summary>
    Dim _IsTimeRecordedMatter As Boolean? = Nothing
    ''' <summary>
    ''' Date Opened- used for setting at matter creation
    ''' </summary>
    Public Property DateOpened As Nullable(Of Date)
        Get
            Try
                ' The stored value comes back as text, and an empty string means the date was
                ' never set. A value that cannot convert to Date lands in the catch, is logged and
                ' reads as Nothing.
                If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("Date Opened")) Then
                    Return Nothing
                Else
                    Return CType(m_oLEAPProperty.GetCustomPropertyValue("Date Opened"), Date)
                End If
            Catch ex As Exception
                _logger.[Error](ex, Nothing)
                Return Nothing
            End Try
        End Get
        Set(value As Nullable(Of Date))
            m_dateOpened = value
            m_oLEAPProperty.SetValue("Date Opened", (value.Value))
        End Set
    End Property

    ''' <summary>
    ''' Add a Zoom meeting to the appointment
    ''' </summary>
    Public Property AddMeeting As Boolean
        Get
            ' An empty stored value returns Nothing, which a Boolean property turns into False.
            ' Otherwise the stored text is converted to Boolean on return. IsBillable and
            ' IsTimeTrackerOverridden follow the same pattern.
            If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("Is Online Meeting")) Then
                Return Nothing
            Else
                Return m_oLEAPProperty.GetCustomPropertyValue("Is Online Meeting")
            End If
        End Get
        Set(value As Boolean)
            m_oLEAPProperty.SetValue("Is Online Meeting", value)
        End Set
    End Property

    ''' <summary>
    ''' Sets that Outlook time entry as billable setting the flag on the LEAP item.  Do not use for matter marker billing rules.  Only used via the toggle button.
    ''' </summary>
    Public Property IsBillable As Boolean
        Get
            If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("LEAPIsBillable")) Then
                Return Nothing
            Else
                Return m_oLEAPProperty.GetCustomPropertyValue("LEAPIsBillable")
            End If
        End Get
        Set(value As Boolean)
            m_oLEAPProperty.SetValue("LEAPIsBillable", value)
        End Set
    End Property

    Public ReadOnly Property IsTimeRecordedMatter As Boolean
        Get
            ' Computed on first read and kept for the life of this object, so a later change of
            ' matter does not refresh it. Items that are not matter-based read as False.
            If Not _IsTimeRecordedMatter.HasValue Then
                _IsTimeRecordedMatter = IIf(IsMatterBased, TimeTracking.GetTimeRecordedMatterFlag(MatterGUID), False)
            End If
            Return _IsTimeRecordedMatter
        End Get
    End Property

    ''' <summary>
    ''' Set to be overridden only once billing rule has been made.  NOT reset with manual changes to billing item.
    ''' </summary>
    Public Property IsTimeTrackerOverridden As Boolean
        Get
            If String.IsNullOrEmpty(m_oLEAPProperty.GetCustomPropertyValue("LEAPIsTimeTrackerOverridden")) Then
                Return Nothing
            Else
                Return m_oLEAPProperty.GetCustomPropertyValue("LEAPIsTimeTrackerOverridden")
            End If
        End Get
        Set(value As Boolean)
            m_oLEAPProperty.SetValue("LEAPIsTimeTrackerOverridden", value)
        End Set
    End Property

    ''' <summary>
    ''' Typed, event-raising reference to the same item held in m_oAppointmentItem. The
    ''' AppointmentItem setter assigns both together.
    ''' </summary>
    Public WithEvents _appointmentItem As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing

    <Description("The Outlook Appointment Object")> _
    <Category("General")> _
    Public Property AppointmentItem() As Object
        Get
            Return m_oAppointmentItem
        End Get
        Set(ByVal value As Object)
            m_oAppointmentItem = value
            _appointmentItem = value
            ' When the new item has no PropertyAccessor, the accessor built for any earlier item
            ' is left in place.
            If Not IsNothing(m_oAppointmentItem) Then
                If Not IsNothing(m_oAppointmentItem.PropertyAccessor) Then
                    m_oLEAPProperty = New LEAPMAPIPropertyAccessor(My.Resources.OutlookPropertySchemaEmails, m_oAppointmentItem.PropertyAccessor)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the ID the meeting service returned. Empty means no meeting was created for this item
    ''' through the service, and the SetMeetingIdIf methods check this before doing anything.
    ''' </summary>
    Public Property OnlineMeetingID As String
        Get
            Return m_oLEAPProperty.GetCustomPropertyValue("Online video meeting ID")
        End Get
        Set(value As String)
            m_oLEAPProperty.SetValue("Online video meeting ID", value.ToString)
        End Set
    End Property

    Public Property OnlineProvider As String
        Get
            Return m_oLEAPProperty.GetCustomPropertyValue("Online video provider ID")
        End Get
        Set(value As String)
            m_oLEAPProperty.SetValue("Online video provider ID", value.ToString)
        End Set
    End Property

    Public Property OnlineProviderMeetingID As String
        Get
            Return m_oLEAPProperty.GetCustomPropertyValue("Online video provider meeting ID")
        End Get
        Set(value As String)
            m_oLEAPProperty.SetValue("Online video provider meeting ID", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Automatically populated at the start of the Appointment Item creation IF there is an added time WorkItem.
    ''' </summary>
    ''' <remarks>Do not alter or set this field unless ABSOLUTELY ESSENTIAL</remarks>
    Public Property TimeEntry As New Stopwatch

    ''' <summary>
    ''' Defaults to view access.
    ''' </summary>
    Public ObvolioLinkViewType As ObvoLioDocumentAccessType = ObvoLioDocumentAccessType.View

    Public Property ObvoLioShareRecipients As New List(Of Microsoft.Office.Interop.Outlook.Recipient)

#End Region

    ''' <summary>
    ''' Creates the online meeting through the service for the given matter, stores its three IDs on
    ''' the item and puts the join URL first in Location. Any failure is rethrown as a
    ''' BrilaTroException, and the status form and cursor are restored in Finally.
    ''' </summary>
    Protected Sub AddOnlineMeeting(ByVal matterGUID As String)

        ' The access check runs before the wait cursor and status form appear, so a refusal leaves
        ' the UI untouched.
        If Not OfficeApplications.Outlook.Appointments.OutlookAppointment.IsZoomAccessEnabledForUser() Then
            MessageBox.Show("Your firm does not have access to Zoom Meetings. Please contact LEAP.", [Public].PublicInformation.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Try
            Cursor.Current = Cursors.WaitCursor

            Tools.StatusForm.StatusFormShow("Adding Zoom Meeting Link...")

            Dim meetingDetails = GetMeetingInfo()

            Dim meetingService As New ObvoLioIntegratorApiMeetingService

            ' To do: check if we can use the current token to access a list of providers (assuming the endpoint only brings back those that are valid to the current user)
            Dim sAuthToken As String = Modules.Auth.LeapAuth.GetAuthToken()
            ' Comes back empty when the config file fails to load or holds no matching server
            ' record, which leaves only the relative path below.
            Dim sLCIUrl As String = GetLCIntegratorUrlFromConfig()

            Dim onlineMeetingRequest As New CreateOnlineMeetingRequest()

            onlineMeetingRequest.OrganiserEmail = meetingDetails.organizerEmail
            onlineMeetingRequest.MatterId = matterGUID
            onlineMeetingRequest.Title = AppointmentItem.Subject
            onlineMeetingRequest.Details = AppointmentItem.Subject
            onlineMeetingRequest.Locations = meetingDetails.locations
            onlineMeetingRequest.Attendees = meetingDetails.attendees
            onlineMeetingRequest.Schedule = meetingDetails.schedule

            Dim sCreateOnlineMeetingUrl As String = sLCIUrl & "/api/Meetings"

            Dim createOnlineMeetingAdhocResponse = meetingService.CreateOnlineMeeting(sAuthToken, sCreateOnlineMeetingUrl, onlineMeetingRequest)

            ' UpdateOnlineMeeting and DeleteOnlineMeeting later use these three IDs to address the
            ' same meeting.
            OnlineMeetingID = createOnlineMeetingAdhocResponse.Id
            OnlineProvider = createOnlineMeetingAdhocResponse.Provider
            OnlineProviderMeetingID = createOnlineMeetingAdhocResponse.ProviderMeetingId

            ' The join URL goes first and any existing location follows after "; ". For example,
            ' URL U and location "Room 4" give "U; Room 4", which GetMeetingInfo later splits back
            ' into two entries.
            Dim location As String = createOnlineMeetingAdhocResponse.MeetingUrl
            If Not String.IsNullOrEmpty(AppointmentItem.Location) Then
                location = location & String.Format("; {0}", AppointmentItem.Location)
            End If
            AppointmentItem.Location = location

        Catch ex As Exception
            Throw New BrilaTroException("Unable to create zoom meeting", ex)
        Finally
            Tools.StatusForm.StatusFormHide()
            Cursor.Current = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Update online meeting in Obvolio
    ''' </summary>
    Protected Sub UpdateOnlineMeeting(ByVal matterGUID As String)

        ' Sends the item's current title, attendees, locations and times for the meeting named by
        ' OnlineMeetingID. Failures are only logged, so the caller carries on even if the remote
        ' meeting is not updated.
        Try
            Dim meetingDetails = GetMeetingInfo()

            Dim meetingService As New ObvoLioIntegratorApiMeetingService

            ' To do: check if we can use the current token to access a list of providers (assuming the endpoint only brings back those that are valid to the current user)
            Dim sAuthToken As String = Modules.Auth.LeapAuth.GetAuthToken()
            Dim sLCIUrl As String = GetLCIntegratorUrlFromConfig()

            Dim onlineMeetingUpdate As New UpdateOnlineMeetingRequest()

            ' ExternalId carries the provider's key, while the URL path carries the service's own
            ' ID. AddOnlineMeeting stores both.
            onlineMeetingUpdate.ExternalId = OnlineProviderMeetingID
            onlineMeetingUpdate.OrganiserEmail = meetingDetails.organizerEmail
            onlineMeetingUpdate.MatterId = matterGUID
            onlineMeetingUpdate.Title = AppointmentItem.Subject
            onlineMeetingUpdate.Details = AppointmentItem.Subject
            onlineMeetingUpdate.Locations = meetingDetails.locations
            onlineMeetingUpdate.Attendees = meetingDetails.attendees
            onlineMeetingUpdate.Schedule = meetingDetails.schedule

            Dim sUpdateOnlineMeetingUrl As String = sLCIUrl & String.Format("/api/Meetings/{0}", OnlineMeetingID)

            meetingService.UpdateOnlineMeeting(sAuthToken, sUpdateOnlineMeetingUrl, onlineMeetingUpdate)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the remote meeting named by OnlineMeetingID, then blanks the three stored IDs so the
    ''' item no longer counts as a service-created meeting.
    ''' </summary>
    Public Sub DeleteOnlineMeeting()

        Try
            Dim meetingService As New ObvoLioIntegratorApiMeetingService

            ' attempt to re-use the cached token and discover redirect first
            Dim sAuthToken As String = Modules.Auth.LeapAuth.GetAuthToken()
            Dim sLCIUrl As String = GetLCIntegratorUrlFromConfig()

            Dim sDeleteOnlineMeetingUrl As String = sLCIUrl & "/api/Meetings"
            meetingService.DeleteOnlineMeeting(sAuthToken, sDeleteOnlineMeetingUrl, OnlineMeetingID)

            ' Cleared only after the delete call returns. On failure the IDs stay, so the delete
            ' can be tried again.
            OnlineMeetingID = ""
            OnlineProvider = ""
            OnlineProviderMeetingID = ""
        Catch ex As Exception
            'set this flag to true to prevent the dirty check on SaveAppointment
            OfficeApplications.Outlook.Appointments.OutlookAppointment.AppointmentActionInProgress(OfficeApplications.Outlook.Appointments.OutlookAppointment.AppointmentActions.None) = True
            Throw New BrilaTroException("Unable to delete zoom meeting", ex)    '  display a standard message
        End Try

    End Sub

    ''' <summary>
    ''' Carries the data that GetMeetingInfo collects from the item into the create and update
    ''' requests.
    ''' </summary>
    Public Class MeetingInfo
        Public Property locations As New List(Of String)
        Public Property attendees As New List(Of ElriZa.Services.Attendee)
        Public Property schedule As New ElriZa.Services.Schedule
        Public Property organizerEmail As String
    End Class

    ''' <summary>
    ''' Builds the request data from the item as it stands now. It collects the organiser, the
    ''' non-blank location parts, the resolved recipients other than the organiser, and start and
    ''' end times in the appointment's own time zone.
    ''' </summary>
    Public Function GetMeetingInfo() As MeetingInfo

        Dim meetingInfoResult As New MeetingInfo

        meetingInfoResult.organizerEmail = GetOrganizerEmail()

        ' locations
        Dim arrLocation() As String = AppointmentItem.Location.Trim().Split(";")
        ' Location "U; ; Room 4" yields "U" and "Room 4": blank parts are skipped and each kept
        ' part is trimmed.
        For Each location As String In arrLocation
            If String.IsNullOrWhiteSpace(location) Then
                Continue For
            End If
            meetingInfoResult.locations.Add(location.Trim())
        Next

        ' attendees
        If AppointmentItem.Recipients.Count > 0 Then
            ' Recipients are resolved before their addresses are read. This step is skipped when
            ' there are none.
            AppointmentItem.Recipients.ResolveAll()
        End If

        Dim recipients = AppointmentItem.Recipients
        For Each recipient As Microsoft.Office.Interop.Outlook.Recipient In recipients
            ' The address is compared with the organiser's address by exact string equality, so a
            ' difference in letter case keeps the organiser in the list.
            Dim address As String = GetSMTPAddressForRecipients(recipient)
            ' skip the organiser if they are an attendee - even though they are managing the actions which we are attempting to sync
            If meetingInfoResult.organizerEmail = address Then
                Continue For
            End If
            Dim meetingAttendee As New ElriZa.Services.Attendee
            meetingAttendee.FirstName = recipient.Name
            meetingAttendee.LastName = recipient.Name
            meetingAttendee.Email = address
            meetingInfoResult.attendees.Add(meetingAttendee)
        Next

        'schedule
        'get Schedule 
        '   Get Start & End Date & Time --> UTC Format
        '   Convert UTC time to Local/Organizer TimeZone
        Dim appointmentTimeZone = System.TimeZoneInfo.FindSystemTimeZoneById(AppointmentItem.StartTimeZone.ID)
        ' Both times are converted with the start time zone. For example, a StartUTC of 01:00 in a
        ' zone ten hours ahead gives 11:00 local.
        Dim startDateAndTime As DateTime = System.TimeZoneInfo.ConvertTimeFromUtc(CType(AppointmentItem.StartUTC, DateTime), appointmentTimeZone)
        Dim endDateAndTime As DateTime = System.TimeZoneInfo.ConvertTimeFromUtc(CType(AppointmentItem.EndUTC, DateTime), appointmentTimeZone)

        ' Written without an offset, so 11:00 local becomes text ending in "T11:00:00", and the
        ' receiving side must read it as a time in the appointment's zone.
        Dim startDate As String = startDateAndTime.ToString("yyyy-MM-ddTHH:mm:ss")
        Dim endDate As String = endDateAndTime.ToString("yyyy-MM-ddTHH:mm:ss")

        meetingInfoResult.schedule.StartDate = startDate
        meetingInfoResult.schedule.EndDate = endDate

        Return meetingInfoResult
    End Function
    ''' <summary>
    ''' Loads the DNS config file and returns the integrator base URL for the user's server type.
    ''' Returns an empty string when loading fails or no record matches.
    ''' </summary>
    Private Function GetLCIntegratorUrlFromConfig() As String

        Dim sLCIUrl As String = String.Empty
        Dim oXElement As XElement = Nothing

        Try

            ' A load failure leaves the URL empty without showing an error.
            If Tools.XML.XML.LoadXMLFile(oXElement, My.FilePaths.FilePaths.DNSConfigXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then Exit Try

            ' This picks the first record that has a ObvoLioIntegratorURL child and whose
            ' ServerType equals the description of the user's server. Any exception here is
            ' logged, shown to the user, and leaves the result empty.
            sLCIUrl = oXElement.Elements.
                Where(Function(oRecord As XElement) Not IsNothing(oRecord.<ObvoLioIntegratorURL>.FirstOrDefault) AndAlso oRecord.<ServerType>.Value = Tools.Toolbox.ReturnEnumDescription(My.UserInformation.UserInformation.UserServer)).FirstOrDefault.<ObvoLioIntegratorURL>.Value

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return sLCIUrl

    End Function

    ''' <summary>
    ''' Reads a recipient's address from a MAPI property through its PropertyAccessor. An exception
    ''' here passes up through GetMeetingInfo to its caller.
    ''' </summary>
    Private Function GetSMTPAddressForRecipients(
                recipient As Microsoft.Office.Interop.Outlook.Recipient) As String
        Return recipient.PropertyAccessor.GetProperty(
            "http://schemas.microsoft.com/mapi/proptag/0x39FE001E").ToString()
    End Function

    ''' <summary>
    ''' Resolves the organiser's address entry to an email through the shared Outlook helper.
    ''' GetMeetingInfo uses it both as the request organiser and to drop the organiser from the
    ''' attendees.
    ''' </summary>
    Public Function GetOrganizerEmail() As String
        Return OfficeApplications.Outlook.Outlook.GetEmailFromAddressEntry(AppointmentItem.GetOrganizer, True)
    End Function

    ''' <summary>
    ''' Records a Teams meeting made outside the service, first from the join URL stored in a named
    ''' MAPI property and then from the Location text. Only the provider and its meeting key are
    ''' kept, and OnlineMeetingID is left empty.
    ''' </summary>
    Public Sub SetMeetingIdIfTeamsMeeting(ByVal appointmentItem As Microsoft.Office.Interop.Outlook.AppointmentItem)

        If Not String.IsNullOrEmpty(OnlineMeetingID) Then Return ' if this appointment is already a Obvolio meeting, then exit sub

        Dim meetingJoinUrlPropertyConst As String = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/SkypeTeamsMeetingUrl/0x0000001F"
        Dim isTeamsMeeting As Boolean = False

        Try
            Dim teamsMeetingJoinUrl = appointmentItem.PropertyAccessor.GetProperty(meetingJoinUrlPropertyConst)  'Teams Meeting ID population

            ' When the property is missing, GetProperty raises; the error is logged and the
            ' Location check below still runs.
            If Not String.IsNullOrEmpty(teamsMeetingJoinUrl) Then

                ' Kept empty so later calls still pass the guard above and can detect the meeting
                ' again.
                OnlineMeetingID = String.Empty
                OnlineProvider = m_msTeamsProviderName
                OnlineProviderMeetingID = GetTeamsId(teamsMeetingJoinUrl)
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        ' Falls back to scanning each semicolon-separated part of Location for a Teams link.
        If (Not isTeamsMeeting) AndAlso (Not appointmentItem.Location Is Nothing) AndAlso OfficeApplications.Outlook.Appointments.OutlookAppointment.IsLocationaTeamsMeeting(appointmentItem.Location) Then
            GetTeamsIDFromLocation(appointmentItem.Location)
        End If

    End Sub

    ''' <summary>
    ''' Records a Zoom meeting made outside the service, from a named MAPI property holding JSON or
    ''' else from the Location text. Like the Teams version, it stores the provider and key and
    ''' leaves OnlineMeetingID empty.
    ''' </summary>
    Public Sub SetMeetingIdIfZoomMeeting(ByVal appointmentItem As Microsoft.Office.Interop.Outlook.AppointmentItem)

        If Not String.IsNullOrEmpty(OnlineMeetingID) Then Return ' if this appointment is already a Obvolio meeting, then exit sub

        Dim zoomMeetingPropertyConst As String = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/cecp-a7ca6c74-33fb-43a4-a3e4-781078f0eff5/0x0000001F"  ' Zoom Meeting ID population
        Dim isZoomMeeting As Boolean = False

        Try
            Dim zoomMeetingJson As Object = appointmentItem.PropertyAccessor.GetProperty(zoomMeetingPropertyConst)

            If Not String.IsNullOrEmpty(zoomMeetingJson) Then

                ' The property holds JSON whose "zwopInfo" value is itself a JSON string, so it is
                ' parsed twice and "meetingKey" is read from the inner object. Missing keys throw
                ' and are logged, which leaves isZoomMeeting False so the location fallback runs.
                Dim meetingKeySaveFormat As String = Newtonsoft.Json.Linq.JObject.Parse(((CType(Newtonsoft.Json.Linq.JObject.Parse(zoomMeetingJson)("zwopInfo"), Newtonsoft.Json.Linq.JValue).Value)))("meetingKey").ToString

                OnlineMeetingID = String.Empty
                OnlineProvider = m_zoomProviderName
                OnlineProviderMeetingID = meetingKeySaveFormat

                'Set the flag to true and then don't try to get the ZoomID using the Appt location.
                isZoomMeeting = True
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        If (Not isZoomMeeting) AndAlso (Not appointmentItem.Location Is Nothing) AndAlso OfficeApplications.Outlook.Appointments.OutlookAppointment.IsLocationaZoomMeeting(appointmentItem.Location) Then
            GetZoomIDFromLocation(appointmentItem.Location)
        End If

    End Sub
    ''' <summary>
    ''' Takes the first semicolon-separated part that is a Zoom link and stores the text after its
    ''' last "/" as the key; for example, "a/j/123" gives "123". A part that throws is logged and
    ''' the scan moves on.
    ''' </summary>
    Private Sub GetZoomIDFromLocation(location As String)

        Dim arrLocation() As String = location.Split(";")
        For Each sLocation As String In arrLocation
            Try
                If OfficeApplications.Outlook.Appointments.OutlookAppointment.IsLocationaZoomMeeting(sLocation) Then

                    Dim arrLocationItems() As String = sLocation.Split("/")
                    Dim meetingKey As String = arrLocationItems(arrLocationItems.Length - 1)

                    OnlineMeetingID = String.Empty
                    OnlineProvider = m_zoomProviderName
                    OnlineProviderMeetingID = meetingKey

                    Exit For
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Same scan as GetZoomIDFromLocation, except that GetTeamsId cuts out the key.
    ''' </summary>
    Private Sub GetTeamsIDFromLocation(location As String)

        Dim arrLocation() As String = location.Split(";")
        For Each sLocation As String In arrLocation
            Try
                If OfficeApplications.Outlook.Appointments.OutlookAppointment.IsLocationaTeamsMeeting(sLocation) Then
                    OnlineMeetingID = String.Empty
                    OnlineProvider = m_msTeamsProviderName
                    OnlineProviderMeetingID = GetTeamsId(sLocation)

                    Exit For
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
        Next

    End Sub


    Private Function GetTeamsId(teamsMeetingURL As String) As String

        ' Returns the part of the join URL that follows "meetup-join/"
        Const startLookupString = "meetup-join/"

        ' For "x/meetup-join/abc/0" the marker starts at 2, so startPosition is 14 and "abc/0" is
        ' returned. When the marker is missing, IndexOf gives -1 and the text from position 11 on
        ' is returned.
        Dim startPosition As Int32 = teamsMeetingURL.IndexOf(startLookupString) + startLookupString.Length
        ' This is a length, not an end index, so the substring runs from startPosition to the end
        ' of the string.
        Dim endPosition As Int32 = teamsMeetingURL.Length - startPosition

        Return teamsMeetingURL.Substring(startPosition, endPosition)

    End Function

    ''' <summary>
    ''' Stops the running stopwatch, sends the entry through SendSaveNewTimeEntryXML and, on
    ''' success, restarts the stopwatch from zero. Each save therefore covers only the time since
    ''' the previous one. Any failure, including a stopwatch that is not running, ends in the "Could
    ''' not create time entry." message.
    ''' </summary>
    Public Sub SaveNewTimeEntry()

        Dim functionReturnValue As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try

            If IsNothing(TimeEntry) OrElse (Not TimeEntry.IsRunning) Then
                _logger.Debug("TimeEntry object is nothing or not running- cannot perform save")
                Exit Try
            End If

            ' A blank subject is filled from MatterFileNumber before the entry is sent; for
            ' example, file number 123 gives "Matter - 123".
            If String.IsNullOrWhiteSpace(AppointmentItem.Subject) Then
                AppointmentItem.Subject = String.Format("Matter - {0}", MatterFileNumber)
            End If

            ' Stopped before the send. When the send fails it is not restarted, so a later save
            ' finds it not running.
            TimeEntry.Stop()
            If OfficeApplications.Outlook.OutlookLeapMarkup.SendSaveNewTimeEntryXML(Me) = LEAPFunctionResult.Failure Then
                Exit Try
            End If
            ' Restart zeroes the elapsed time and starts counting again.
            TimeEntry.Restart()
            Tools.Toolbox.BringToFront()

            functionReturnValue = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        If functionReturnValue = LEAPFunctionResult.Failure Then
            MsgBox(String.Format("Could not create time entry."), vbInformation + vbMsgBoxSetForeground, My.AutomationSettings.ApplicationName)
        End If

        _logger.Debug(String.Format("SaveNewTimeEntry: {0} in LEAPAppointment", functionReturnValue))

    End Sub

#Region "Property Not Shared between Types"

    ''' Special property (must be implemented once in each sub-class)
    ''' <summary>
    ''' The Set and Get are specifically handeled in the child object (Meeting, Task, Appointments)
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Property MatterFileNumber As String Implements IMatterContactsOutlookItem.MatterFileNumber

    ''' <summary>
    ''' Decides whether IsTimeRecordedMatter asks TimeTracking for a flag or reads False.
    ''' </summary>
    Public MustOverride ReadOnly Property IsMatterBased As Boolean Implements IMatterContactsOutlookItem.IsMatterBased

    Public MustOverride Property MatterGUID As Guid Implements IMatterContactsOutlookItem.MatterGUID

    Public MustOverride Property Source As LEAPSource Implements IMatterContactsOutlookItem.Source

    Public MustOverride Property LEAPContacts As LEAPAddressBook Implements IMatterContactsOutlookItem.LEAPContacts

    Public MustOverride Property FirmGUID As Guid


    ''' <summary>
    ''' Display the Contact Dialog Form that shows only contacts with Email address data on our LEAP Server for the Matter selected.
    ''' </summary>
    ''' <remarks>This is appointment controlled so we can programatically add an Appointment at this time.  This is desired for appointments/meetings/tasks, but not emails.</remarks>
    Public Sub ShowContactDialog(Optional bShowError As Boolean = True)
        ' Checks that the matter has cards, builds the contact book on first use, and opens either
        ' the Outlook contact dialog or the address book dialog, depending on the user setting. A
        ' matter without cards raises BrilaTroNotSubscribedToMatterException, which the first
        ' catch shows as an expected error.
        Try

            Dim cardService = ElriZa.Services.DI.ServiceLocator.Resolve(Of ICardService)()
            ' Runs the async card lookup to completion on this thread, blocking until the matter's
            ' cards return.
            Dim doc = AsyncUtil.RunSync(Function() cardService.CreateCardListFromMatterCards(MatterGUID.ToString))

            ' Clearing LEAPContacts makes the next call build a fresh book once the matter has
            ' cards.
            If doc Is Nothing OrElse Not doc.HasElements Then
                _reloadAddressBook = True
                LEAPContacts = Nothing
                Throw New BrilaTroNotSubscribedToMatterException(MatterGUID)
            End If

            If IsNothing(LEAPContacts) Then
                LEAPContacts = New LEAPAddressBook(CType(Me, IMatterContactsOutlookItem))
                _reloadAddressBook = False
            End If

            ' Counts the book's entries for this item. When there are none, the message shows only
            ' if bShowError is True, and no dialog opens.
            If LEAPContacts(Me).Count = 0 Then
                If bShowError Then
                    MsgBox(String.Format("There are no cards on matter {0} with email addresses.", Me.MatterFileNumber.ToString), vbInformation + vbMsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                End If
                Return
            Else
                If My.OutlookSettings.UseOutlookAddressBook Then
                    OfficeApplications.Outlook.MatterContact.ShowOutlookContactDialog(Me.MatterFileNumber, Me.AppointmentItem, True)
                Else
                    OfficeApplications.Outlook.MatterContact.ShowAddressBookDialog(Me, Me.AppointmentItem)
                End If
            End If

        Catch ex As BrilaTroNotSubscribedToMatterException
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            _logger.[Error](ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Toggles the Booleon state of isBillable for the apointment.  This is NOT for matter marker billing.
    ''' </summary>
    ''' <remarks>ONLY used for changing the state of billing via the toggle button</remarks>
    Public Sub ToggleBillable()
        ' An empty stored flag reads as False, so the first toggle on a new item stores True.
        IsBillable = Not IsBillable

    End Sub

End Class
