Imports System.IO
Imports Xunit
Imports DalvaZaHost
Imports Outlook = Microsoft.Office.Interop.Outlook

' Appointments on a matter, in the Outlook the mail cases use (the add-in starts once in a process).
Partial Public Class FiledMailTests

    ' Video Conference in the window of an appointment the desktop program made on a matter (its Create_Appointment request,
    ' as the request handler hands it on) makes the appointment's meeting at the meetings API (DNSConfig's
    ' ObvoLioIntegratorURL, here the matter web APIs) with the user's sign-in: the meeting's URL goes in front of the
    ' appointment's location, and the API holds the meeting with the appointment's subject, the matter, the organiser and
    ' the times.
    <Fact>
    Public Sub VideoConferenceOnAnAppointmentOnAMatterMakesItsMeeting()
        Dim matter = Guid.NewGuid()
        Dim dnsConfig = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "DNSConfig.xml")
        Using apis As New MatterWebApis.MatterWebApiServer()
            Dim servers = XElement.Load(dnsConfig)
            servers.<Server>.First(Function(s) s.<ServerType>.Value = "AWS Test").SetElementValue("ObvoLioIntegratorURL", apis.BaseUrl.TrimEnd("/"c))
            servers.Save(dnsConfig)
            Host.RecordOrigin()
            ' Signed in: the desktop program's answer may come later than the add-in waits at its first ask.
            Assert.True(Threading.SpinWait.SpinUntil(Function() BrilaTro.Modules.Auth.LeapAuth.GetAuthToken() IsNot Nothing, 20000))
            BrilaTro.OfficeApplications.Outlook.Appointments.OutlookAppointment.CreateAppointment(
                <Create_Appointment><MatterId><%= matter %></MatterId><AppointmentInformation><Subject>Settlement conference</Subject>
                    <Location>Room 4</Location><Start_DateTime>2026-12-16T10:00:00</Start_DateTime><End_DateTime>2026-12-16T11:30:00</End_DateTime>
                </AppointmentInformation></Create_Appointment>)
            Dim appointment As Outlook.AppointmentItem = Host.Application.ActiveInspector().CurrentItem

            Host.Invoke("Microsoft.Outlook.Appointment", "TabMeetingGrpRenmeNia_btnVideoConference", "onAction", appointment.GetInspector)
            ' The user closes the window (answering the add-in's note on the matter, which the install's matter list lacks).
            Dim answering = AnswerModalBoxes()
            appointment.Close(Outlook.OlInspectorClose.olDiscard)
            answering.Stop()
            Host.RecordOrigin("PreviewPane")   ' as the other cases find it

            Dim meeting = Assert.Single(apis.Meetings.Held.Values)
            Assert.Equal(CStr(meeting("meetingUrl")) & "; Room 4", appointment.Location)
            Assert.Equal({"Settlement conference", matter.ToString(), Host.Application.Session.CurrentUser.Address, "2026-12-16T10:00:00", "2026-12-16T11:30:00"},
                         {meeting("title"), meeting("matterId"), meeting("organiserEmail"), meeting("schedule")("startDate"), meeting("schedule")("endDate")}.Select(Function(v) CStr(v)))
        End Using
    End Sub

End Class
