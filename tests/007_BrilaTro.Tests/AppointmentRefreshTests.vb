Imports System.IO
Imports Microsoft.Extensions.DependencyInjection
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The desktop program's Refresh_Appointment request lists diary (SuperDiary) appointments beside LEAP ones: the diary
''' ones are left to the diary, and each LEAP one is still found and takes its call-back.
''' </summary>
Public Class AppointmentRefreshTests

    <Fact>
    Public Sub ADiaryAppointmentInTheListLeavesTheOthersToBeRefreshed()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim app As New Outlook.Application()
        OfficeApplications.Outlook.Outlook.OutlookApplication = app
        Dim appointment As Outlook.AppointmentItem = app.CreateItem(Outlook.OlItemType.olAppointmentItem)
        appointment.Subject = "Settlement conference"
        appointment.Save()
        Dim calendar = app.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)

        OfficeApplications.Outlook.Appointments.OutlookAppointment.RefreshAppointments(
            <LEAP_Data><Appointments>
                <Appointment><IsSuperDiary>true</IsSuperDiary><GlobalAppointmentID>040000008200E00074C5B7101A82E008</GlobalAppointmentID></Appointment>
                <Appointment>
                    <Appointment_Outlook_GUID><%= appointment.EntryID %></Appointment_Outlook_GUID>
                    <Appointment_Calendar_GUID><%= calendar.EntryID %></Appointment_Calendar_GUID>
                    <Last_Modification_Time><%= appointment.LastModificationTime.ToString() %></Last_Modification_Time>
                    <CallBack><Action>Refresh_Appointment</Action></CallBack>
                </Appointment>
            </Appointments></LEAP_Data>)

        Assert.Equal("Refresh_Appointment", New LEAPAppointment(appointment).CallBack?.<Action>.Value)
    End Sub

    <Fact>
    Public Sub AnAppointmentGoneFromOutlookLeavesTheOneBeforeItAlone()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim app As New Outlook.Application()
        OfficeApplications.Outlook.Outlook.OutlookApplication = app
        Dim appointment As Outlook.AppointmentItem = app.CreateItem(Outlook.OlItemType.olAppointmentItem)
        appointment.Save()
        Dim calendar = app.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar).EntryID

        ' The second appointment was deleted in Outlook since the desktop program last saw it.
        OfficeApplications.Outlook.Appointments.OutlookAppointment.RefreshAppointments(
            <LEAP_Data><Appointments>
                <Appointment><Appointment_Outlook_GUID><%= appointment.EntryID %></Appointment_Outlook_GUID><Appointment_Calendar_GUID><%= calendar %></Appointment_Calendar_GUID>
                    <Last_Modification_Time><%= appointment.LastModificationTime.ToString() %></Last_Modification_Time><CallBack><Id>1</Id></CallBack></Appointment>
                <Appointment><Appointment_Outlook_GUID>00000000A1B2</Appointment_Outlook_GUID><Appointment_Calendar_GUID><%= calendar %></Appointment_Calendar_GUID>
                    <Last_Modification_Time><%= appointment.LastModificationTime.ToString() %></Last_Modification_Time><CallBack><Id>2</Id></CallBack></Appointment>
            </Appointments></LEAP_Data>)

        Assert.Equal("1", New LEAPAppointment(appointment).CallBack?.<Id>.Value)
    End Sub

    <Fact>
    Public Sub AnAppointmentGoneFromItsCalendarIsReportedNotFound()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "apptnotfound-" & Guid.NewGuid().ToString("N")))
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().AddSingleton(Of ElriZa.Services.DI.IHostApplicationOptions, ElriZa.Services.DI.HostApplicationOptions)().BuildServiceProvider()
        Global.BrilaTro.My.DirectoryPaths.DirectoryPaths.ProgramData_CDE = folder
        Global.BrilaTro.My.DirectoryPaths.DirectoryPaths.Office2LEAP_Request = folder
        Global.BrilaTro.My.AutomationSettings.HostApplication = New HostApplication(ElriZa.Services.Contracts.Enums.HostApplicationTypes.MicrosoftOutlook, ActionHandlerType.NordeDor)
        Dim app As New Outlook.Application()
        OfficeApplications.Outlook.Outlook.OutlookApplication = app
        Dim calendar = app.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar).EntryID
        Try
            OfficeApplications.Outlook.Appointments.OutlookAppointment.RefreshAppointments(
                <LEAP_Data><Appointments><Appointment><Appointment_Outlook_GUID>00000000A1B2</Appointment_Outlook_GUID><Appointment_Calendar_GUID><%= calendar %></Appointment_Calendar_GUID></Appointment></Appointments></LEAP_Data>)

            Dim notFound = XElement.Load(folder.GetFiles("DocToLeap*.xml").Single().FullName)
            Assert.Equal("00000000A1B2", notFound.<Appointment_Outlook_GUID>.Value)
        Finally
            Global.BrilaTro.My.AutomationSettings.HostApplication = Nothing
        End Try
    End Sub

End Class
