Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports DalvaZaHost
Imports Outlook = Microsoft.Office.Interop.Outlook

' Outlook with the add-in started, on a desktop install whose desktop program runs. The add-in starts once in a process
' (as in Outlook), so the cases share it.
Public Class StartedOutlook
    Implements IDisposable
    Public ReadOnly Instance As New LeapInstance("outlook.exe", GetType(Outlook.Application).Assembly.Location)
    Public ReadOnly Host As DalvaZaHost.OutlookHost

    Public Sub New()
        LeapInstance.Save(Path.Combine(Instance.Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data", "Admin", "Firm.xml"),
                          <Firm Id="0b9d6a52-5c1f-4d3e-8a7b-6c5d4e3f2a1b"><ByLawyers>true</ByLawyers></Firm>)
        Host = New DalvaZaHost.OutlookHost()
        ' An error painting a window is reported and the window stays, as WinForms' error box lets it go on (Continue); Mono's
        ' own handling ends every window instead (fAttachments' header painter needs visual styles, which Mono lacks here).
        AddHandler Application.ThreadException, Sub(sender, e) Console.Error.WriteLine(e.Exception.Message)
        ' The desktop program runs (the add-in looks for its process by name).
        File.Copy("/bin/sleep", Path.Combine(Instance.Root, "brilalio"))
        _desktop = Process.Start(Path.Combine(Instance.Root, "brilalio"), "600")
    End Sub

    Private ReadOnly _desktop As Process

    Public Sub Dispose() Implements IDisposable.Dispose
        _desktop.Kill()
    End Sub
End Class

' Mails received and filed to a matter, worked on in their windows through the add-in's ribbon, as the user does.
Public Class FiledMailTests
    Implements IClassFixture(Of StartedOutlook)

    Private ReadOnly Instance As LeapInstance
    Private ReadOnly Host As DalvaZaHost.OutlookHost

    Public Sub New(outlook As StartedOutlook)
        Instance = outlook.Instance
        Host = outlook.Host
    End Sub

    ''' <summary>A received mail filed to a matter, open in its window.</summary>
    Private Function Filed(subject As String, sender As String, Optional matter As Guid = Nothing) As Outlook.MailItem
        Dim mail = Host.Receive(subject, sender)
        Call New BrilaTro.PelvaVik(mail).SetActualMatterBasedDetail("F-" & subject, If(matter = Guid.Empty, Guid.NewGuid(), matter))
        mail.Display()
        Return mail
    End Function

    ' Remove from Matter acts on the window the user is in (Outlook's active inspector), so with two mails open it
    ' removes the link of the one whose window was activated last, and leaves the other's.
    <Fact>
    Public Sub RemoveFromMatterInAMailsWindowUnlinksThatMailOnly()
        Dim mails = {Filed("Contract draft", "Ann Lee"), Filed("Settlement offer", "Bob Ray")}
        Assert.All(mails, Sub(m) Assert.True(BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.IsEmailMatterBased(m)))

        ' The user clicks into the first mail's window and answers Yes to "Remove this email from Matter ...?".
        mails(0).GetInspector.Activate()
        Dim answering = AnswerModalBoxes(Sub(box) box.DialogResult = DialogResult.Yes)
        Host.Invoke("Microsoft.Outlook.Mail.Read", "TabReadMessageGrpRenmeNiaMnuReadMessage_btnRemoveFromMatter", "onAction", mails(0).GetInspector)
        answering.Stop()

        Assert.False(BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.IsEmailMatterBased(mails(0)))
        Assert.True(BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.IsEmailMatterBased(mails(1)))
    End Sub

    ' Add Time Entry in a filed mail's window asks the desktop program for a time entry on the mail's matter, with the time
    ' the mail has been open.
    <Fact>
    Public Sub AddTimeEntryInAFiledMailsWindowRequestsTheTimeItWasOpenOnItsMatter()
        Dim boxes As New List(Of String)
        Dim answering = AnswerModalBoxes(Sub(box)
                                 boxes.Add(box.Text)
                                 box.Close()
                             End Sub)
        Dim matter = Guid.NewGuid()
        Dim mail = Filed("Time spent", "Ann Lee", matter)
        Thread.Sleep(1500)
        Host.Invoke("Microsoft.Outlook.Mail.Read", "TabReadMessageGrpRenmeNia_btnAddTimeEntry", "onAction", mail.GetInspector)
        answering.Stop()

        Assert.Empty(boxes)
        Dim request = Directory.GetFiles(Instance.RequestsToDesktop, "DocToLeap_*.xml").Select(Function(f) XElement.Load(f)).
            Single(Function(x) x.<Action>.Value = "Save_New_Time_Entry")
        Assert.Equal(matter.ToString(), request.<MatterId>.Value)
        Assert.InRange(CDbl(request.<Time_Entry>.Value), 1.5, 60)
    End Sub

    ' Attachments as PDF in a filed mail's window lists the matter's documents to attach, under the list's columns (here the
    ' user takes them from the local list that the desktop program keeps).
    <Fact>
    Public Sub AttachmentsAsPdfListsTheMattersDocuments()
        BrilaTro.My.AutomationSettings.DocListSource = ElriZa.Services.Contracts.Enums.ElvoBexDocListSource.FileSystem
        Dim matter = Guid.NewGuid()
        LeapInstance.Save(Path.Combine(Instance.Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data", "Matters", matter.ToString() & "_DocList.xml"),
                          <Documents>
                              <Document><RecordId>1</RecordId><Name>Lease</Name><Created>2026-03-02</Created><Type>docx</Type><DeleteCode>0</DeleteCode></Document>
                              <Document><RecordId>2</RecordId><Name>Plan</Name><Created>2026-03-05</Created><Type>pdf</Type><DeleteCode>0</DeleteCode></Document>
                          </Documents>)
        Dim mail = Filed("Send the lease", "Ann Lee", matter)
        Dim columns As String() = Nothing, rows As String() = Nothing
        Dim answering = AnswerModalBoxes(Sub(box)
                                 Dim list = box.Controls.Find("lvAttachments", True).OfType(Of ListView)().FirstOrDefault()
                                 columns = list?.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text).ToArray()
                                 rows = list?.Items.Cast(Of ListViewItem)().Select(Function(r) r.Text).ToArray()
                                 box.DialogResult = DialogResult.Cancel
                             End Sub)
        Host.Invoke("Microsoft.Outlook.Mail.Read", "getAttachmentsPDF", "onAction", mail.GetInspector)
        answering.Stop()

        Assert.Equal({"Name", "Created", "Staff"}, columns)
        Assert.Equal({"Lease", "Plan"}, rows)
    End Sub

    ' Assign to Matter in a mail's window puts up the status window ("Loading Matters...") until the matter dialog hands it
    ' back (that WPF dialog can't open here, so the window stays up); Assign attachments then shows its own "Loading
    ' Matters..." in that window, and does not wait on the window forever.
    <Fact>
    Public Sub AssignAttachmentsWhileTheStatusWindowIsUpUpdatesIt()
        Dim attachment = Path.Combine(Instance.Root, "Lease.txt")
        File.WriteAllText(attachment, "Lease")
        Dim mail = Host.Receive("Lease attached", "Ann Lee", attachment)
        mail.Display()
        Host.Invoke("Microsoft.Outlook.Mail.Read", "TabReadMessageGrpRenmeNia_btnAssignToMatter", "onAction", mail.GetInspector)
        Assert.True(SpinWait.SpinUntil(Function() StatusShown() = "Loading Matters...", 30000))

        Dim second As New Thread(Sub() Host.Invoke("Microsoft.Outlook.Mail.Read", "btnAttachments_AssignAttachments", "onAction", mail.GetInspector)) With {.IsBackground = True}
        second.Start()
        If Not second.Join(30000) Then
            ' The window's thread waits on the lock that the hung step holds: it is let go, so the other cases can run.
            CType(GetType(BrilaTro.Tools.StatusForm.StatusForm).GetField("_formThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Thread).Interrupt()
            Assert.Fail("Assign attachments hung on the status window")
        End If
        Assert.Equal("Loading Matters...", StatusShown())
        BrilaTro.Tools.StatusForm.StatusFormHide()
    End Sub

    ''' <summary>The text of the status window (it runs on a thread of its own), Nothing while none is up.</summary>
    Private Function StatusShown() As String
        Dim window = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "fStatus")
        Return window?.Controls.Find("lblText", True).FirstOrDefault()?.Text
    End Function

End Class
