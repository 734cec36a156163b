Imports System.IO
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

' An appointment and a task assigned to a matter (as the add-in's assign-to-matter dialog does) and saved by the user in
' their windows: the desktop program gets the item on its matter. In FiledMailTests' class, as the add-in starts once.
Partial Public Class FiledMailTests

    ''' <summary>The requests the add-in has written to the desktop program in that folder, for that matter.</summary>
    Private Function RequestsFor(folder As String, matter As Guid) As XElement()
        Return Directory.GetFiles(folder, "*.xml").Select(Function(f) XElement.Load(f)).
            Where(Function(x) x...<MatterId>.Any(Function(m) m.Value = matter.ToString())).ToArray()
    End Function

    ''' <summary>A matter of the desktop program's matter list (where the add-in finds its file number); its id.</summary>
    Private Function ListedMatter(fileNumber As String) As Guid
        Dim matter = Guid.NewGuid()
        Dim list = Path.Combine(Instance.Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data", "Matters", "MatterList.xml")
        Dim matters = If(File.Exists(list), XElement.Load(list), <Matters/>)
        matters.Add(<Matter guid=<%= matter.ToString() %>><FileNumber><%= fileNumber %></FileNumber><DeleteCode>0</DeleteCode></Matter>)
        LeapInstance.Save(list, matters)
        Return matter
    End Function

    ' One save by the user gives the desktop program one Save_Appointment on the matter; changed and saved again, one more.
    <Fact>
    Public Sub SavingAnAppointmentOnAMatterRequestsOneSavePerSave()
        Dim matter = ListedMatter("F-Hearing")
        Dim appointment As Outlook.AppointmentItem = Host.Application.CreateItem(Outlook.OlItemType.olAppointmentItem)
        appointment.Subject = "Hearing"
        appointment.Display()
        BrilaTro.OfficeApplications.Outlook.Appointments.OutlookAppointment.AssignToMatter(appointment,
            New ElriZa.Robin.AssignToMatter.AssignToMatterOutput With {.MatterId = matter.ToString(), .MatterFileNumber = "F-Hearing"}, False)
        appointment.Save()
        Dim afterFirst = RequestsFor(Instance.RequestsToDesktop, matter).Count(Function(x) x.<Action>.Value = "Save_Appointment")
        appointment.Location = "Court 3"
        appointment.Save()

        Assert.Equal(1, afterFirst)
        Assert.Equal(2, RequestsFor(Instance.RequestsToDesktop, matter).Count(Function(x) x.<Action>.Value = "Save_Appointment"))
    End Sub

    ' A task assigned to a matter and saved sends the desktop program the task on its matter.
    <Fact>
    Public Sub SavingATaskOnAMatterSendsItToTheDesktopProgram()
        Dim matter = ListedMatter("F-Call")
        Dim task As Outlook.TaskItem = Host.Application.CreateItem(Outlook.OlItemType.olTaskItem)
        task.Subject = "Call the client"
        task.Display()
        BrilaTro.OfficeApplications.Outlook.Tasks.OutlookTask.AssignToMatter(task, matter.ToString(), "F-Call")
        task.Save()

        Dim sent = Path.Combine(Instance.Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data", "Tasks", "Send")
        Assert.Contains("Call the client", RequestsFor(sent, matter).Select(Function(x) x.<Subject>.Value))
    End Sub

End Class
