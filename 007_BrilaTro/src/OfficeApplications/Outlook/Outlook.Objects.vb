' Builds the XML that describes Outlook appointments and tasks for the diary service, and writes
' close-email notifications to the automation output file. The full appointment element comes from
' CreateSuperdiaryApiAppointmentXML. GetAddToListAppointmentXml wraps that element in a Request
' envelope and then calls LeapEncryption.AddHash once the tree is built. The smaller action
' builders choose MatterId and MatterNo from the ElriZaActions value, leaving them out for
' RemoveFromMatter. The close-email subs save their XML first and only then clear the opened-email
' lists. The last two helpers read an Outlook task property and the staff XML file, and each
' returns an empty or False result on any exception.
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports BrilaTro.OfficeApplications.Outlook
Imports BrilaTro.My
Imports BrilaTro.My.FilePaths
Imports BrilaTro.My.UserInformation
Imports BrilaTro.Public
Imports BrilaTro.SuperDiary
Imports BrilaTro.Tools
Imports BrilaTro.Tools.XML
Imports ElriZa.Core.Extensions
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI
Imports ElriZa.Services.SuperDiary
Imports BrilaTro.Features.Settings.Commands

Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace OfficeApplications.Outlook
Partial Module OutlookLeapMarkup

#Region "Public Subs"

    ''' <summary>
    ''' Builds the complete Appointment element for one appointment. Start and end come from the UTC
    ''' values, using a custom format in which T and Z are copied literally and HH is the 24-hour
    ''' clock, so 2:05:09 pm UTC is written as "14:05:09" followed by Z. Optional children
    ''' (Billable, CalendarName, Organiser, Attendees, Attachments, Online) are appended after the
    ''' fixed block, in that order.
    ''' </summary>
    Public Function CreateSuperdiaryApiAppointmentXML(appointment As SuperDiaryAPIAppointment, token As String, appointmentXMLAction As ElriZaActions) As XElement

        Dim startUTC As String = appointment._appointmentItem.StartUTC.ToString("yyyy-MM-ddTHH:mm:ssZ")
        Dim endUTC As String = appointment._appointmentItem.EndUTC.ToString("yyyy-MM-ddTHH:mm:ssZ")
        Dim MatterIDexcludingGUID As String
        ' For RemoveFromMatter the MatterId carries PreviousMatterGUID. Every other action carries
        ' the current MatterGUID.
        If appointmentXMLAction = ElriZaActions.RemoveFromMatter Then
            MatterIDexcludingGUID = appointment.PreviousMatterGUID.ToString
        Else
            MatterIDexcludingGUID = appointment.MatterGUID.ToString
        End If

        ' DeleteCode is "1" only for RemoveFromMatter and "0" otherwise. IIf returns Object, but
        ' both branches are strings, so the embedded text is the same either way.
        Dim DeleteCode = IIf(appointmentXMLAction = ElriZaActions.RemoveFromMatter, "1", "0")
        ' Importance is written as the integer value of the enum, while BusyStatus is written as
        ' the enum name. IsConfirmed, IsLegacy and IsConfirmable are always "false", and
        ' SuperDiaryAppointmentId is always empty. Wrapping the literal in New XElement gives a
        ' fresh element to append to.
        Dim xleapxml = New XElement(<Appointment>
                                        <AppointmentId><%= appointment.AppointmentGuid.ToString %></AppointmentId>
                                        <Subject><%= appointment._appointmentItem.Subject %></Subject>
                                        <Body><%= appointment._appointmentItem.Body %></Body>
                                        <Location><%= appointment._appointmentItem.Location %></Location>
                                        <StartDate><%= startUTC %></StartDate>
                                        <EndDate><%= endUTC %></EndDate>
                                        <All_Day_Event><%= appointment._appointmentItem.AllDayEvent %></All_Day_Event>
                                        <MatterId><%= MatterIDexcludingGUID %></MatterId>
                                        <MatterNo><%= appointment.MatterFileNumber %></MatterNo>
                                        <Importance><%= Convert.ToInt32(appointment._appointmentItem.Importance) %></Importance>
                                        <Timezone><%= appointment._appointmentItem.StartTimeZone.ID %></Timezone>
                                        <CriticalDateId><%= appointment.CriticalDateId %></CriticalDateId>
                                        <IsConfirmed><%= "false" %></IsConfirmed>
                                        <Reminder><%= appointment._appointmentItem.ReminderMinutesBeforeStart %></Reminder>
                                        <DeleteCode><%= DeleteCode %></DeleteCode>
                                        <Busy_Status><%= appointment._appointmentItem.BusyStatus.ToString() %></Busy_Status>
                                        <SuperDiaryAppointmentId><%= "" %></SuperDiaryAppointmentId>
                                        <IsLegacy><%= "false" %></IsLegacy>
                                        <IsConfirmable><%= "false" %></IsConfirmable>
                                    </Appointment>)

        'add billable if auto time is enabled
        If PublicInformation.AutoTimeEnabled Then
            ' Billable is only present when auto time is enabled, so consumers must treat it as
            ' optional.
            xleapxml.Add(<Billable><%= appointment.IsBillable %></Billable>)
        End If

        'supplying either staffid from calendar name or staff id from outlook appointment, not both
        Dim staffId As String = ""
        Dim userId As String = ""

        ' The organiser's Address is read straight from the returned object and is used both for
        ' the Organiser node and for the attendee filter below.
        Dim organiserEmailAddress = SuperDiary.GetOrganiser(appointment._appointmentItem, appointment)
        Dim organiserEmail As String = organiserEmailAddress.Address
        'if the appointment was on a group calendar, use the calendar name to get the staffid
        If Not String.IsNullOrEmpty(appointment.CalendarName) Then
            ' On a group calendar the calendar name is also sent, and userId stays empty for this
            ' branch.
            xleapxml.Add(New XElement(<CalendarName><%= appointment.CalendarName %></CalendarName>))
            ' Result blocks until the firm contacts have been fetched. The staff id is then the
            ' first contact whose Email equals the organiser address exactly, case-sensitively. If
            ' nothing matches, FirstOrDefault yields Nothing.
            Dim contacts = ServiceLocator.Resolve(Of ILeapContactsService)().GetFirmEmailContacts().Result

            If contacts IsNot Nothing Then
                staffId = (From c In contacts
                           Where organiserEmail = c.Email
                           Select contactStaffId = c.StaffId).FirstOrDefault
            End If
        Else
            ' The token's staff id is used only when the appointment has no OrganiserStaffId and a
            ' token is present. Otherwise OrganiserStaffId is kept, even if it is empty. IIf
            ' evaluates both branches, so GetTokenStaffId runs whatever value is chosen.
            staffId = IIf(String.IsNullOrEmpty(appointment.OrganiserStaffId) And Not String.IsNullOrEmpty(token), TokenUtils.GetTokenStaffId(token), appointment.OrganiserStaffId)

            ' The user id is empty without a token. As with the line above, IIf still evaluates
            ' GetTokenUserId(token) when the token is empty.
            userId = IIf(String.IsNullOrEmpty(token), "", TokenUtils.GetTokenUserId(token))

        End If

        ' Starts empty so that the Attendees node is left out when there are no attendees or when
        ' every attendee is filtered away.
        Dim atnds As New List(Of EmailAddress)

        'Organiser node
        xleapxml.Add(New XElement(<Organiser>
                                      <Address><%= organiserEmail %></Address>
                                      <Name><%= organiserEmailAddress.Name %></Name>
                                      <StaffId><%= staffId %></StaffId>
                                      <UserId><%= userId %></UserId>
                                      <GlobalAppointmentId><%= appointment.AppointmentItem.GlobalAppointmentID %></GlobalAppointmentId>
                                  </Organiser>))

        'attendees node
        If appointment.SuperdiaryAttendees IsNot Nothing AndAlso appointment.SuperdiaryAttendees.Count > 0 Then
            ' Drops the organiser from the attendee list. The check is a substring match on the
            ' trimmed, lowercased attendee address against the trimmed, lowercased organiserEmail.
            ' When organiserEmail is empty, no attendee is dropped.
            atnds = appointment.SuperdiaryAttendees.Where(Function(x) String.IsNullOrEmpty(organiserEmail) OrElse Not x.address.Trim.ToLower.Contains(organiserEmail.Trim.ToLower)).ToList
        End If

        If atnds.Count > 0 Then
            ' The embedded empty string gives the element empty content before Attendee children
            ' are added. Each attendee's UserId is always written as an empty element.
            Dim attendeesNode = New XElement(<Attendees>
                                                 <%= "" %>
                                             </Attendees>)
            For Each a In atnds
                attendeesNode.Add(New XElement(<Attendee>
                                                   <Address><%= a.Address %></Address>
                                                   <Name><%= a.Name %></Name>
                                                   <StaffId><%= a.StaffId %></StaffId>
                                                   <UserId/>
                                               </Attendee>))
            Next
            xleapxml.Add(attendeesNode)
        End If

        'offline atachments nodes.. if any
        If appointment.OfflineAttachments IsNot Nothing AndAlso appointment.OfflineAttachments.Count > 0 Then
            Dim attachmentsNode = New XElement(<Attachments>
                                                   <%= "" %>
                                               </Attachments>)

            ' Each offline attachment is sent with an empty Id, Type "0" and Delete false. Only
            ' Name and FilePath come from the item.
            For Each aItem As GalneliaAttachmentItem In appointment.OfflineAttachments
                attachmentsNode.Add(New XElement(<Attachment>
                                                     <Id/>
                                                     <Name><%= aItem.Name %></Name>
                                                     <Type><%= "0" %></Type>
                                                     <FilePath><%= aItem.FilePath %></FilePath>
                                                     <Delete>false</Delete>
                                                 </Attachment>))
            Next
            xleapxml.Add(attachmentsNode)
        End If

        ' The Online block is keyed on the provider meeting id alone. MeetingId and Provider are
        ' written as they are, even if they are empty.
        If Not String.IsNullOrEmpty(appointment.OnlineProviderMeetingID) Then
            xleapxml.Add(<Online IsOnline="true">
                             <MeetingId><%= appointment.OnlineMeetingID %></MeetingId>
                             <Provider><%= appointment.OnlineProvider %></Provider>
                             <ProviderMeetingId><%= appointment.OnlineProviderMeetingID %></ProviderMeetingId>
                         </Online>)
        End If

        Return xleapxml
    End Function


    ''' <summary>
    ''' Builds the short action request for an appointment. For RemoveFromMatter only AppointmentId
    ''' and Action are written. Other actions also carry MatterId and MatterNo, and
    ''' AssignAppointmentToMatter additionally carries the Outlook GlobalAppointmentID as ICalUid.
    ''' </summary>
    Public Function CreateSuperdiaryAPIAppointmentActionXML(appointment As SuperDiaryAPIAppointment, appointmentXMLAction As ElriZaActions) As XElement

        Dim matterIdExcludingGUID As String = IIf(appointmentXMLAction = ElriZaActions.RemoveFromMatter, appointment.PreviousMatterGUID.ToString, appointment.MatterGUID.ToString)

        Dim basicLeapRequestActionXML = <Appointment>
                                            <AppointmentId><%= appointment.AppointmentGuid.ToString %></AppointmentId>
                                        </Appointment>

        Dim leapmarkup = New XElement(basicLeapRequestActionXML)


        If appointmentXMLAction <> ElriZaActions.RemoveFromMatter Then
            leapmarkup.Add(<MatterId><%= matterIdExcludingGUID %></MatterId>)
            leapmarkup.Add(<MatterNo><%= appointment.MatterFileNumber %></MatterNo>)
        End If


        If appointmentXMLAction = ElriZaActions.AssignAppointmentToMatter Then
            leapmarkup.Add(<ICalUid><%= appointment.AppointmentItem.GlobalAppointmentID %></ICalUid>)
        End If

        ' Action is appended last, so it follows whichever optional children were added. Its text
        ' is the enum's description, not the enum name.
        leapmarkup.Add(<Action><%= Toolbox.ReturnEnumDescription(appointmentXMLAction) %></Action>)

        Return leapmarkup
    End Function

    ''' <summary>
    ''' Task counterpart of the appointment action builder. Here Action sits directly after TaskId,
    ''' ahead of any matter fields, and matter details are again omitted for RemoveFromMatter.
    ''' </summary>
    Public Function CreateSuperdiaryAPITaskActionXML(leapTask As SuperDiaryAPITask, taskXMLAction As ElriZaActions) As XElement

        Dim matterIdExcludingGUID As String = IIf(taskXMLAction = ElriZaActions.RemoveFromMatter, leapTask.PreviousMatterGUID.ToString, leapTask.MatterGUID.ToString)
        ' For non-remove actions this resolves to MatterFileNumber. The previous file number is
        ' only chosen for RemoveFromMatter, a case in which MatterNo is not written.
        Dim matterNumber As String = IIf(taskXMLAction = ElriZaActions.RemoveFromMatter, leapTask.PreviousMatterFileNumber, leapTask.MatterFileNumber)

        Dim basicLeapRequestActionXML = <Task>
                                            <TaskId><%= leapTask.TaskGUID.ToString %></TaskId>
                                            <Action><%= Toolbox.ReturnEnumDescription(taskXMLAction) %></Action>
                                        </Task>

        Dim leapmarkup = New XElement(basicLeapRequestActionXML)


        If taskXMLAction <> ElriZaActions.RemoveFromMatter Then
            leapmarkup.Add(<MatterId><%= matterIdExcludingGUID %></MatterId>)
            leapmarkup.Add(<MatterNo><%= matterNumber %></MatterNo>)
        End If

        Return leapmarkup
    End Function

    ''' <summary>
    ''' Notifies LEAPwork that the user has {'closed'/'removed from opened emails'} an email sent to LEAP 
    ''' by SuperDiary - this action allows the time-based draft to be matched to the appropriate LEAP Time 
    ''' entry when the user files the email (or the email attachments).
    ''' </summary>
    ''' <param name="oPelvaVik"></param>
    ''' <remarks></remarks>
    Public Sub SendLEAPCloseEmailXML(oPelvaVik As PelvaVik, Optional addActivityNodes As Boolean = True)
        Dim leapXml As XElement = Nothing
        Try

            ' The activity-node flag is passed straight to CreateCloseEmailXML, which decides what
            ' the element contains.
            leapXml = CreateCloseEmailXML(oPelvaVik, addActivityNodes)

            ' The file is written before the email leaves the opened list. If saving throws, the
            ' removal is skipped and the email stays tracked.
            XML.SaveXML(FilePaths.AutomationOutputFileNamePath.FullName, leapXml)
            Outlook.RemoveFromOpenedPelvaVikMatterDetails(oPelvaVik.DocumentGUID)
        Catch ex As Exception
            ' Any failure is rethrown as a BrilaTroException, keeping the message and the original
            ' exception as the inner exception.
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            leapXml = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Notifies LEAPwork that the user has {'closed'/'removed from opened emails'} an email sent to LEAP 
    ''' by SuperDiary - this action allows the time-based draft to be matched to the appropriate LEAP Time 
    ''' entry when the user files the email (or the email attachments).
    ''' </summary>
    ''' <param name="pelvaVik"></param>
    ''' <remarks></remarks>
    Public Sub SendLEAPCloseEmailXML(pelvaVik As PelvaVikInfo, Optional removeFromOpenedEmailList As Boolean = True, Optional actionType As AutoTimeActionType = AutoTimeActionType.View)
        Dim leapXml As XElement = Nothing
        Try
            ' This overload passes the auto-time action type, View by default, instead of an
            ' activity-node flag.
            leapXml = CreateCloseEmailXML(pelvaVik, actionType)

            XML.SaveXML(FilePaths.AutomationOutputFileNamePath.FullName, leapXml)
            ' Callers can keep the email tracked by passing False. When True, the email is removed
            ' from both the opened-email list and the explorer-selection list.
            If removeFromOpenedEmailList Then
                Outlook.RemoveFromOpenedPelvaVikMatterDetails(pelvaVik.DocumentGUID)
                Outlook.RemoveFromSelectedPelvaVikFromExplorerMatterDetails(pelvaVik.DocumentGUID)
            End If
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            leapXml = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds the bare Request envelope with Action="AddToList". The user id comes from
    ''' UserInformation.UserGUID, and RequestDate is the current UTC time in the same
    ''' literal-T-and-Z format used for appointment dates.
    ''' </summary>
    Private Function GetAddToListAppointmentXml(
                                        requestId As String,
                                        instanceGuid As String,
                                        firmGUID As String) As XElement

        Dim xleapxml = <Request Action="AddToList">
                           <RequestId><%= requestId %></RequestId>
                           <UserId><%= UserInformation.UserGUID.ToString %></UserId>
                           <InstanceGuid><%= instanceGuid %></InstanceGuid>
                           <FirmId><%= firmGUID %></FirmId>
                           <RequestDate><%= Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ") %></RequestDate>
                       </Request>

        Return New XElement(xleapxml)
    End Function


    Public Function GetAddToListAppointmentXml(
                                        requestId As String,
                                        instanceGuid As String,
                                        token As String,
                                        superDiaryAPIAppointment As SuperDiaryAPIAppointment,
                                        appointmentXMLAction As ElriZaActions) As XElement

        ' The resulting nesting is Request > RequestItems Type="Appointment" > RequestItem
        ' Id=appointment GUID > Appointment. The firm id comes from the appointment itself.
        Dim requestXml As XElement = GetAddToListAppointmentXml(requestId, instanceGuid, superDiaryAPIAppointment.FirmGUID.ToString)
        Dim requestItemsXml As XElement = <RequestItems Type="Appointment"></RequestItems>
        Dim requestItemsAppointment As New XElement(requestItemsXml)


        ' The RequestItem Id repeats the AppointmentGuid that also appears inside the Appointment
        ' as AppointmentId.
        Dim requestItemAppointment As New XElement(<RequestItem Id=<%= superDiaryAPIAppointment.AppointmentGuid.ToString %>>
                                                       <%= "" %>
                                                   </RequestItem>)

        Dim leapmarkup As XElement = CreateSuperdiaryApiAppointmentXML(superDiaryAPIAppointment, token, appointmentXMLAction)
        requestItemAppointment.Add(leapmarkup)

        requestItemsAppointment.Add(requestItemAppointment)

        requestXml.Add(requestItemsAppointment)

        ' AddHash is called only after every child has been added to the request.
        LeapEncryption.AddHash(requestXml)

        Return requestXml
    End Function


#End Region

    Public Function GetTaskOwner(task As Microsoft.Office.Interop.Outlook.TaskItem) As String
        Try
            ' Reads a named MAPI property through the task's PropertyAccessor, identified by its
            ' schema URL.
            Dim taskOwner As String = task.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062008-0000-0000-C000-000000000046}/8580001F")

            'if the sent email is empty, then just use superdiary address
            If String.IsNullOrEmpty(taskOwner) Then
                ' Falls back to the default diary address when the property is empty.
                taskOwner = SuperDiary.SuperDiary.GetDefaultEmail(13)
            End If

            Return taskOwner
        Catch ex As Exception
            ' Exceptions are logged and execution falls through, so callers receive an empty
            ' string rather than an error.
            _logger.Error(ex, Nothing)
        End Try
        Return String.Empty
    End Function

    Public Function IsLinkedEmailOfLoggedInUserSameAsOutlookEmail(email As String) As Boolean
        Try
            Dim staffXml As XElement = Nothing
            ' The comparison only happens when the current staff member's XML file loads with
            ' Success. Any other load result returns False.
            If XML.LoadXMLFile(staffXml, FilePaths.StaffXML(My.Staff.Staff.StaffGUID).FullName, False, 5, True) = LEAPFunctionResult.Success Then
                Dim linkedEmail = staffXml.<Preferences>.<LeapAuth>.<Email>.Value
                ' The comparison ignores case on both sides. If the Email element is missing,
                ' Value is Nothing and ToLower throws, which is caught and logged below, so the
                ' result is False.
                Return (email.ToLower = linkedEmail.ToLower)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return False
    End Function
End Module
End Namespace
