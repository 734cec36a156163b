' Produces the XML messages exchanged with LEAP for Outlook appointments, diary tasks and diary
' appointments, and writes a save-document message to the automation output file. Each public
' builder first obtains a base element, either from a standard-markup helper or by building one
' itself. For the lean actions it returns that base as it is. Otherwise it appends further item
' details and calls SetActivityXML when the item carries a DateOpened value. Dates are passed to
' AddValidDate or formatted explicitly, and any exception is rethrown as BrilaTroException with
' the original as its inner exception.
Imports System.Xml
Imports ElriZa.Services.Common
Imports ElriZa.Services.Contracts
Imports ElriZa.Utilities
Imports LanmeVo
Imports ElriZa.Services
Imports ElriZa.Services.SuperDiary
Imports ElriZa.Services.CriticalDateManagement
Imports ElriZa.Utilities.JsonUtils
Imports ElriZa.Services.Common.CalendarEventMatching
Imports ElriZa.Services.ActionFramework.ActionRequests

Namespace OfficeApplications.Outlook
    Partial Friend Module OutlookLeapMarkup
        ''' <summary>
        ''' Builds the appointment message. RemoveFromMatter, DeleteAppointment and
        ''' AppointmentNotFound get only the markup from GetStandardAppointmentXML. Any failure is
        ''' rethrown as BrilaTroException, keeping the message and the inner exception.
        ''' </summary>
        Public Function GetLEAPAppointmentXML(oLEAPAppointment As LEAPAppointment, oAction As ElriZaActions) As XElement
            Dim oXMLElement As XElement = Nothing
            Try
                oXMLElement = GetStandardAppointmentXML(oLEAPAppointment, oAction)
                'Some actions do not need the rest of the markup added so just return the default lean xml
                If oAction = ElriZaActions.RemoveFromMatter Or oAction = ElriZaActions.DeleteAppointment Or oAction = ElriZaActions.AppointmentNotFound Then
                    Return oXMLElement
                End If


                ' Each value is written by adding an empty element and then filling Element(name).
                ' Element returns the first child with that name, so the value lands in the
                ' element just added only if the standard markup has no earlier child of the same
                ' name.
                oXMLElement.Add(New XElement("Appointment_Calendar_GUID"))
                ' Parent of an Outlook item is the folder that holds it, so this is the calendar
                ' folder's EntryID rather than the appointment's own.
                oXMLElement.Element("Appointment_Calendar_GUID").Add(oLEAPAppointment.AppointmentItem.Parent.EntryID)

                oXMLElement.Add(New XElement("Appointment_Outlook_GUID"))
                oXMLElement.Element("Appointment_Outlook_GUID").Add(oLEAPAppointment.AppointmentItem.EntryID)
                oXMLElement.Add(New XElement("All_Day_Event"))
                oXMLElement.Element("All_Day_Event").Add(oLEAPAppointment.AppointmentItem.AllDayEvent)
                oXMLElement.Add(New XElement("Busy_Status"))
                oXMLElement.Element("Busy_Status").Add(oLEAPAppointment.AppointmentItem.BusyStatus.ToString)
                oXMLElement.Add(New XElement("End_DateTime"))
                ' Left empty here. AddValidDate is called with this name further down, after the
                ' time zone IDs have been read.
                oXMLElement.Element("End_DateTime").Add("")
                oXMLElement.Add(New XElement("Location"))
                oXMLElement.Element("Location").Add(oLEAPAppointment.AppointmentItem.Location)
                oXMLElement.Add(New XElement("Organiser"))
                oXMLElement.Element("Organiser").Add(oLEAPAppointment.AppointmentItem.Organizer)
                oXMLElement.Add(New XElement("Reminder_Minutes"))
                oXMLElement.Element("Reminder_Minutes").Add(oLEAPAppointment.AppointmentItem.ReminderMinutesBeforeStart)
                oXMLElement.Add(New XElement("Start_DateTime"))
                ' Also left empty here. AddValidDate is called for Start_DateTime together with
                ' the start time zone.
                oXMLElement.Element("Start_DateTime").Add("")
                oXMLElement.Add(New XElement("Subject"))
                oXMLElement.Element("Subject").Add(oLEAPAppointment.AppointmentItem.Subject)

                oXMLElement.Add(New XElement("Attendees"))
                oXMLElement.Element("Attendees").Add(oLEAPAppointment.AppointmentItem.RequiredAttendees.ToString)

                'Convert to UTC and output in a standard format before setting in the XElement
                Dim lastModificationTime = CType(oLEAPAppointment.AppointmentItem.LastModificationTime, DateTime)
                ' A DateTime of unspecified kind is treated as local time by ToUniversalTime. For
                ' example, a local 14:30 on a machine at UTC+10 becomes 04:30 UTC.
                lastModificationTime = lastModificationTime.ToUniversalTime
                ' The "u" pattern gives the universal sortable form yyyy-MM-dd HH:mm:ssZ, so the
                ' value above is written with the time 04:30:00Z.
                Dim strLastModificationTime = lastModificationTime.ToString("u")
                oXMLElement.Add(New XElement("Last_Modification_Time"))
                oXMLElement.Element("Last_Modification_Time").Add(strLastModificationTime)

                ' The Online block is added only when a provider meeting ID exists. MeetingId and
                ' Provider are then written as they are, even when empty.
                If Not (String.IsNullOrEmpty(oLEAPAppointment.OnlineProviderMeetingID)) Then
                    oXMLElement.Add(New XElement("Online"))

                    Dim xeOnline = oXMLElement.Element("Online")

                    xeOnline.Add(New XAttribute("IsOnline", "true"))

                    xeOnline.Add(New XElement("MeetingId"))
                    xeOnline.Element("MeetingId").Add(oLEAPAppointment.OnlineMeetingID)

                    xeOnline.Add(New XElement("Provider"))
                    xeOnline.Element("Provider").Add(oLEAPAppointment.OnlineProvider)

                    xeOnline.Add(New XElement("ProviderMeetingId"))
                    xeOnline.Element("ProviderMeetingId").Add(oLEAPAppointment.OnlineProviderMeetingID)
                End If

                'Set the calendar - time zones
                Dim startTimeZone As String = oLEAPAppointment.AppointmentItem.StartTimeZone.ID
                ' These are Outlook time zone IDs. They are written out on their own and also
                ' passed to AddValidDate alongside the matching wall-clock times.
                Dim endTimeZone As String = oLEAPAppointment.AppointmentItem.EndTimeZone.ID

                oXMLElement.Add(New XElement("Start_DateTime_TimeZone"))
                oXMLElement.Element("Start_DateTime_TimeZone").Add(startTimeZone)
                oXMLElement.Add(New XElement("End_DateTime_TimeZone"))
                oXMLElement.Element("End_DateTime_TimeZone").Add(endTimeZone)

                ' EndInEndTimeZone and StartInStartTimeZone are wall-clock times in each end's own
                ' zone, which is why each call is paired with that zone's ID. OriginalDate repeats
                ' the start time but with a different final flag.
                AddValidDate(oXMLElement, "End_DateTime", CType(oLEAPAppointment.AppointmentItem.EndInEndTimeZone, DateTime), False, endTimeZone, True)
                AddValidDate(oXMLElement, "Start_DateTime", CType(oLEAPAppointment.AppointmentItem.StartInStartTimeZone, DateTime), False, startTimeZone, True)
                AddValidDate(oXMLElement, "OriginalDate", CType(oLEAPAppointment.AppointmentItem.StartInStartTimeZone, DateTime), False, startTimeZone, False)

                ' Billable is written only when automatic time recording is switched on.
                If [Public].PublicInformation.AutoTimeEnabled Then
                    oXMLElement.Add(New XElement("Billable"))
                    oXMLElement.Element("Billable").Add(oLEAPAppointment.IsBillable)
                End If


                'Add the activity element if an Appointment is opened/closed
                If oAction = ElriZaActions.ChangeAppointment Or oAction = ElriZaActions.SaveAppointment Then
                    ' Activity is recorded only for change and save actions on an item that has
                    ' been opened. CType from Double to Integer rounds to the nearest whole
                    ' number, with ties going to the even one, so 90.6 seconds becomes 91. A value
                    ' beyond Integer range throws and is wrapped below.
                    If Not oLEAPAppointment.DateOpened Is Nothing Then
                        SetActivityXML(oXMLElement, oLEAPAppointment.DateOpened, Date.Now, CType(oLEAPAppointment.TimeEntry.Elapsed.TotalSeconds, Integer))
                    End If
                End If

            Catch ex As Exception
                ' Every failure, including Outlook COM errors and null properties, reaches the
                ' caller as a BrilaTroException with the original kept as the inner exception.
                Throw New BrilaTroException(ex.Message, ex)
            End Try
            Return oXMLElement
        End Function

        ''' <summary>
        ''' Builds the diary task message by hand instead of through a standard helper, with the
        ''' Action element set to the fixed text Update_Task.
        ''' </summary>
        Public Function GetSuperDiaryAPITaskXML(superDiaryAPITask As SuperDiaryAPITask, oAction As ElriZaActions) As XElement
            Dim oXMLElement As XElement = Nothing
            Try
                Dim taskGuid As String = ""
                If superDiaryAPITask.TaskGUID <> Guid.Empty Then
                    taskGuid = superDiaryAPITask.TaskGUID.ToString
                End If

                'Added for new LEAP EMB commands

                Dim xeRoot = New XElement("LEAP_Outlook_Task_Data")

                xeRoot.Add(New XElement("PID"))
                ' PID identifies the host Outlook process that sent the message.
                xeRoot.Element("PID").Add(My.AutomationSettings.HostApplication.Process.Id)

                xeRoot.Add(New XElement("Action"))
                xeRoot.Element("Action").Add("Update_Task")

                xeRoot.Add(New XElement("MatterId"))
                xeRoot.Element("MatterId").Add(superDiaryAPITask.MatterGUID.ToString())

                xeRoot.Add(New XElement("TaskId"))
                ' TaskId and MatterId appear both at the root and again inside Task, carrying the
                ' same values.
                xeRoot.Element("TaskId").Add(superDiaryAPITask.ClientID)

                'This is actually the diary task data ..
                xeRoot.Add(New XElement("Task"))

                With xeRoot.Element("Task")

                    .Add(New XElement("TaskId"))
                    .Element("TaskId").Add(superDiaryAPITask.ClientID)

                    .Add(New XElement("MatterId"))
                    .Element("MatterId").Add(superDiaryAPITask.MatterGUID.ToString())

                    .Add(New XElement("Subject"))
                    .Element("Subject").Add(superDiaryAPITask.TaskItem.Subject)

                    .Add(New XElement("Start_Date"))
                    ' Start, due and completed dates are written as empty strings in this markup.
                    .Element("Start_Date").Add("")

                    .Add(New XElement("Due_Date"))
                    .Element("Due_Date").Add("")

                    .Add(New XElement("Completed_Date"))
                    .Element("Completed_Date").Add("")

                    .Add(New XElement("Status"))
                    .Element("Status").Add(superDiaryAPITask.TaskItem.Status.ToString())

                    .Add(New XElement("Owner"))

                    With .Element("Owner")

                        .Add(New XElement("Address"))
                        .Element("Address").Add(superDiaryAPITask.OwnerAddress)

                        .Add(New XElement("Name"))
                        .Element("Name").Add(superDiaryAPITask.OwnerName)

                        .Add(New XElement("StaffId"))
                        .Element("StaffId").Add(superDiaryAPITask.OwnerStaffId)

                        .Add(New XElement("UserId"))
                        .Element("UserId").Add(superDiaryAPITask.OwnerUserId)

                        .Add(New XElement("Sent"))
                        ' Sent is always empty for the task owner.
                        .Element("Sent").Add("")

                        .Add(New XElement("Todo_Guid"))
                        .Element("Todo_Guid").Add(taskGuid)

                    End With

                End With

                ' The XElement copy constructor makes a deep copy, so the activity element below
                ' is added to the copy that is returned.
                oXMLElement = New XElement(xeRoot)

                ''Add the activity element if Diary Task is opened
                If Not superDiaryAPITask.DateOpened Is Nothing Then
                    ' Unlike the LEAP appointment builder, the activity element is added for any
                    ' action whenever the task has been opened.
                    SetActivityXML(oXMLElement, superDiaryAPITask.DateOpened, DateTime.Now, CType(superDiaryAPITask.TimeEntry.Elapsed.TotalSeconds, Integer))
                End If


            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try

            Return oXMLElement
        End Function

        Public Function GetSuperDiaryAPIAppointmentXML(superDiaryAPIAppointment As SuperDiaryAPIAppointment, oAction As ElriZaActions) As XElement
            Dim oXMLElement As XElement = Nothing
            Try
                ' The standard helper already stops after the header for RemoveFromMatter.
                ' DeleteAppointment and AppointmentNotFound still receive the Appointment element
                ' but skip the activity step below.
                oXMLElement = GetStandardSuperDiaryAPIAppointmentXml(superDiaryAPIAppointment, oAction)
                'Some actions do not need the rest of the markup added so just return the default lean xml
                If oAction = ElriZaActions.RemoveFromMatter Or oAction = ElriZaActions.DeleteAppointment Or oAction = ElriZaActions.AppointmentNotFound Then
                    Return oXMLElement
                End If

                ''Add the activity element if an Appointment is opened/closed
                If Not superDiaryAPIAppointment.DateOpened Is Nothing Then
                    SetActivityXML(oXMLElement, superDiaryAPIAppointment.DateOpened, Date.Now,
                                   CType(superDiaryAPIAppointment.TimeEntry.Elapsed.TotalSeconds, Integer))
                End If

            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try
            Return oXMLElement
        End Function

        Private Function GetStandardSuperDiaryAPIAppointmentXml(superDiaryAPIAppointment As SuperDiaryAPIAppointment,
                                                                oAction As ElriZaActions) As XElement

            ' FindSystemTimeZoneById throws when the Outlook zone ID is not a zone registered on
            ' the machine. This helper has no handler, so the exception surfaces in the caller's
            ' Catch block and becomes a BrilaTroException.
            Dim appointmentTimeZone = TimeZoneInfo.FindSystemTimeZoneById(superDiaryAPIAppointment._appointmentItem.StartTimeZone.ID)

            ' Converts the stored UTC start into wall-clock time in the start zone. For example,
            ' 23:00 UTC in a UTC+10 zone becomes 09:00 on the following day. The end time uses the
            ' start zone as well.
            Dim superDiaryStartDateTime As Date =
                    TimeZoneInfo.ConvertTimeFromUtc(superDiaryAPIAppointment._appointmentItem.StartUTC, appointmentTimeZone)
            Dim superDiaryEndDateTime As Date =
                    TimeZoneInfo.ConvertTimeFromUtc(superDiaryAPIAppointment._appointmentItem.EndUTC, appointmentTimeZone)

            ' This format carries no offset or Z, so the zone must travel separately; it is
            ' written in the Timezone element.
            Dim superDiaryStartDateTimeString = superDiaryStartDateTime.ToString("yyyy-MM-ddTHH:mm:ss")
            Dim superDiaryEndDateTimeString = superDiaryEndDateTime.ToString("yyyy-MM-ddTHH:mm:ss")

            'We are using an element rather than values below to ensure we are not sending information that will not be used
            'eg here if we are removing from a matter we just need the LEAP_Outlook_Appointment_Data element as this contains the action being taken
            Dim xeRoot = <LEAP_Outlook_Appointment_Data>
                             <PID><%= My.AutomationSettings.HostApplication.Process.Id %></PID>
                             <Action><%= BrilaTro.Tools.Toolbox.ReturnEnumDescription(oAction) %></Action>
                             <MatterId><%= superDiaryAPIAppointment.MatterGUID.ToString() %></MatterId>
                             <AppointmentId><%= superDiaryAPIAppointment.AppointmentGuid.ToString %></AppointmentId>
                         </LEAP_Outlook_Appointment_Data>

            Dim xeOut = New XElement(xeRoot)

            ' For removal, only the header elements are returned: PID, Action, MatterId and
            ' AppointmentId.
            If oAction = ElriZaActions.RemoveFromMatter Then
                Return xeOut
            End If

            ' An embedded value of Nothing leaves its element present but empty, so optional
            ' fields such as Location still appear in the output.
            Dim xeAppointment = <Appointment>
                                    <MatterId><%= superDiaryAPIAppointment.MatterGUID.ToString() %></MatterId>
                                    <CriticalDateId><%= superDiaryAPIAppointment.CriticalDateId %></CriticalDateId>
                                    <AppointmentId><%= superDiaryAPIAppointment.AppointmentGuid.ToString %></AppointmentId>
                                    <All_Day_Event><%= superDiaryAPIAppointment._appointmentItem.AllDayEvent %></All_Day_Event>
                                    <Busy_Status><%= superDiaryAPIAppointment._appointmentItem.BusyStatus.ToString() %></Busy_Status>
                                    <Location><%= superDiaryAPIAppointment._appointmentItem.Location %></Location>
                                    <Organiser><%= superDiaryAPIAppointment._appointmentItem.Organizer %></Organiser>
                                    <Reminder_Minutes><%= superDiaryAPIAppointment._appointmentItem.ReminderMinutesBeforeStart %></Reminder_Minutes>
                                    <StartDate><%= superDiaryStartDateTimeString %></StartDate>
                                    <EndDate><%= superDiaryEndDateTimeString %></EndDate>
                                    <Timezone><%= superDiaryAPIAppointment._appointmentItem.StartTimeZone.ID %></Timezone>
                                    <Subject><%= superDiaryAPIAppointment._appointmentItem.Subject %></Subject>
                                </Appointment>

            Dim xeAppt = New XElement(xeAppointment)

            ' CalendarName is included only when it is set.
            If Not String.IsNullOrEmpty(superDiaryAPIAppointment.CalendarName) Then
                xeAppt.Add(New XElement(<CalendarName><%= superDiaryAPIAppointment.CalendarName %></CalendarName>))
            End If

            If superDiaryAPIAppointment.SuperdiaryAttendees IsNot Nothing AndAlso superDiaryAPIAppointment.SuperdiaryAttendees.Count > 0 Then
                ' Attendees is built only when at least one attendee exists, so a null or empty
                ' list adds no element at all.
                Dim xeAttendees = New XElement(<Attendees><%= String.Empty %></Attendees>)
                For Each attendee In superDiaryAPIAppointment.SuperdiaryAttendees
                    xeAttendees.Add(
                        New XElement(<Attendee>
                                         <Address><%= attendee.Address %></Address>
                                         <Name><%= attendee.Name %></Name>
                                         <StaffId><%= attendee.StaffId %></StaffId>
                                         <UserId/>
                                         <Sent><%= attendee.Sent %></Sent>
                                     </Attendee>)
                    )
                Next

                xeAppt.Add(xeAttendees)
            End If

            ' OriginalDate is added only for updates. It uses Outlook's start-zone wall-clock
            ' time, while StartDate is derived from the UTC value.
            If oAction = ElriZaActions.UpdateAppointment Then
                AddValidDate(xeAppt, "OriginalDate", superDiaryAPIAppointment._appointmentItem.StartInStartTimeZone,
                             False, superDiaryAPIAppointment._appointmentItem.StartTimeZone.ID, False)
            End If

            If Not (String.IsNullOrEmpty(superDiaryAPIAppointment.OnlineProviderMeetingID)) Then
                xeAppt.Add(New XElement("Online"))

                Dim xeOnline = xeAppt.Element("Online")

                xeOnline.Add(New XAttribute("IsOnline", "true"))

                xeOnline.Add(New XElement("MeetingId"))
                xeOnline.Element("MeetingId").Add(superDiaryAPIAppointment.OnlineMeetingID)

                xeOnline.Add(New XElement("Provider"))
                xeOnline.Element("Provider").Add(superDiaryAPIAppointment.OnlineProvider)

                xeOnline.Add(New XElement("ProviderMeetingId"))
                xeOnline.Element("ProviderMeetingId").Add(superDiaryAPIAppointment.OnlineProviderMeetingID)
            End If

            ' Appointment is appended after the header elements, giving the order header then
            ' Appointment.
            xeOut.Add(xeAppt)

            Return xeOut
        End Function

        ''' <summary>
        ''' Builds the save-document message from the standard precedent markup and writes it to the
        ''' automation output file path.
        ''' </summary>
        Private Sub SendLEAPSaveDocumentXML(ByVal oPelvaVik As PelvaVik)
            Dim oBasicXML As XElement = Nothing
            Try
                oBasicXML = CreateStandardPrecedentXML(oPelvaVik, BrilaTro.Tools.Toolbox.ReturnEnumDescription(ElriZaActions.SaveDocument), False)
                ''If a precedent add in the reason for change
                If oPelvaVik.IsPrecedent Then
                    oBasicXML.Add(New XElement("Reason"))
                    oBasicXML.Element("Reason").Add(oPelvaVik.PrecedentChangeReason)
                End If
                ' The file is written only after all elements have been added, so a failure above
                ' leaves no new output from this call.
                BrilaTro.Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, oBasicXML)
            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            Finally
                oBasicXML = Nothing
            End Try
        End Sub
    End Module
End Namespace
