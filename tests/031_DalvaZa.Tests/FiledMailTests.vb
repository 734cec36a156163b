Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports DalvaZaHost
Imports Outlook = Microsoft.Office.Interop.Outlook

' Outlook with the add-in started, on a desktop install whose desktop program runs (with its sign-in answers,
' tests/Shared/DesktopProgram.vb). The add-in starts once in a process (as in Outlook), so the cases share it.
Public Class StartedOutlook
    Implements IDisposable
    Public ReadOnly Instance As New LeapInstance("outlook.exe", GetType(Outlook.Application).Assembly.Location)
    Public ReadOnly Host As DalvaZaHost.OutlookHost
    Private ReadOnly _dnsConfig As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RenmeNia", "Cloud", "DNSConfig.xml")
    Private ReadOnly _dnsConfigBefore As String = File.ReadAllText(_dnsConfig)

    Public Sub New()
        LeapInstance.Save(Path.Combine(Instance.Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data", "Admin", "Firm.xml"),
                          <Firm Id="0b9d6a52-5c1f-4d3e-8a7b-6c5d4e3f2a1b"><ByLawyers>true</ByLawyers></Firm>)
        _desktopPrograms = DesktopProgram.Start(Instance.Root)
        ' The user chose Local as the attachment source in the settings window, which saves it through the services into the
        ' automation settings file (written with the add-in's defaults at an earlier start).
        Dim paths As New ElriZa.Services.LeapPathService()
        paths.RefreshPaths()
        LeapInstance.Save(paths.AutomationSettingsXMLPath, XElement.Parse(BrilaTro.My.Resources.DefaultAutomationSettings))
        Dim settings As New ElriZa.Services.AutomationSettingsService(paths)
        Dim general = settings.GetGeneralSettings()
        general.DocListSource = ElriZa.Services.Contracts.Enums.ElvoBexDocListSource.FileSystem
        settings.UpdateGeneralSettings(general)
        settings.SaveAutomationSettings()
        Host = New DalvaZaHost.OutlookHost()
        ' The desktop program runs (the add-in looks for its process by name).
        File.Copy("/bin/sleep", Path.Combine(Instance.Root, "brilalio"))
        _desktop = Process.Start(Path.Combine(Instance.Root, "brilalio"), "600")
    End Sub

    Private ReadOnly _desktop As Process
    Private ReadOnly _desktopPrograms As List(Of Process)

    ''' <summary>The server of the online document list: DNSConfig's ClientComponentEndPoint, in the live marker's entry.</summary>
    Public Sub ListDocumentsAt(url As String)
        Dim servers = XElement.Load(_dnsConfig)
        servers.<Server>.First().SetElementValue("MarkerFile", "Galnelia_Acc_RM_L.txt")
        servers.<Server>.First().SetElementValue("ClientComponentEndPoint", url.TrimEnd("/"c))
        servers.Save(_dnsConfig)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _desktop.Kill()
        _desktopPrograms.ForEach(Sub(p) p.Kill())
        File.WriteAllText(_dnsConfig, _dnsConfigBefore)
    End Sub
End Class

' Mails received and filed to a matter, worked on in their windows through the add-in's ribbon, as the user does.
Public Class FiledMailTests
    Implements IClassFixture(Of StartedOutlook)

    Private ReadOnly Instance As LeapInstance
    Private ReadOnly Host As DalvaZaHost.OutlookHost
    Private ReadOnly _outlook As StartedOutlook

    Public Sub New(outlook As StartedOutlook)
        Instance = outlook.Instance
        Host = outlook.Host
        _outlook = outlook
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
        Dim boxes = Answering()
        Dim matter = Guid.NewGuid()
        Dim mail = Filed("Time spent", "Ann Lee", matter)
        Thread.Sleep(1500)
        Host.Invoke("Microsoft.Outlook.Mail.Read", "TabReadMessageGrpRenmeNia_btnAddTimeEntry", "onAction", mail.GetInspector)
        boxes.User.Stop()

        Assert.Empty(boxes.Texts)
        Dim request = Directory.GetFiles(Instance.RequestsToDesktop, "DocToLeap_*.xml").Select(Function(f) XElement.Load(f)).
            Single(Function(x) x.<Action>.Value = "Save_New_Time_Entry")
        Assert.Equal(matter.ToString(), request.<MatterId>.Value)
        Assert.InRange(CDbl(request.<Time_Entry>.Value), 1.5, 60)
    End Sub

    ' Attachments as PDF in a filed mail's window lists the matter's documents to attach, under the list's columns (from the
    ' attachment source the user chose in the settings: Local, the list that the desktop program keeps).
    <Fact>
    Public Sub AttachmentsAsPdfListsTheMattersDocuments()
        Dim matter = Guid.NewGuid()
        LeapInstance.Save(Path.Combine(Instance.Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data", "Matters", matter.ToString() & "_DocList.xml"),
                          <Documents>
                              <Document><RecordId>1</RecordId><Name>Lease</Name><Created>2026-03-02</Created><Type>docx</Type><DeleteCode>0</DeleteCode></Document>
                              <Document><RecordId>2</RecordId><Name>Plan</Name><Created>2026-03-05</Created><Type>pdf</Type><DeleteCode>0</DeleteCode></Document>
                          </Documents>)
        Dim mail = Filed("Send the lease", "Ann Lee", matter)
        Dim columns As String() = Nothing, rows As String() = Nothing
        AttachmentsAsPdf(mail, columns, rows)

        Assert.Equal({"Name", "Created", "Staff"}, columns)
        Assert.Equal({"Lease", "Plan"}, rows)
    End Sub

    ' With the default source (online) the list is the matter's documents online: the add-in asks DNSConfig's
    ' ClientComponentEndPoint with the user's sign-in, here the matter web APIs, which give those saved for the matter.
    <Fact>
    Public Sub AttachmentsAsPdfWithTheDefaultSourceListsTheMattersDocumentsOnline()
        Dim matter = Guid.NewGuid()
        Dim rows As String() = Nothing, questions As List(Of String)
        Using apis As New MatterWebApis.MatterWebApiServer()
            apis.Store($"docs/api/v1/matters/{matter}/correspondences") = Newtonsoft.Json.Linq.JArray.Parse(
                "[{""documentId"":""d1"",""docName"":""Lease"",""ext"":""docx"",""createDate"":""2026-03-02T10:00:00"",""deleteCode"":false}," &
                " {""documentId"":""d2"",""docName"":""Old lease"",""ext"":""docx"",""createDate"":""2026-03-01T10:00:00"",""deleteCode"":true}," &
                " {""documentId"":""d3"",""docName"":""Plan"",""ext"":""pdf"",""createDate"":""2026-03-05T10:00:00"",""deleteCode"":false}]")
            _outlook.ListDocumentsAt(apis.BaseUrl)
            questions = AttachmentsAsPdf(Filed("Send the plan", "Ann Lee", matter), Nothing, rows, online:=True)
        End Using

        Assert.Empty(questions)
        Assert.Equal({"Lease", "Plan"}, rows)
    End Sub

    ' With the online list's server stopped the add-in asks whether to go on without a connection; Yes lists the matter's
    ' documents from the local list.
    <Fact>
    Public Sub AttachmentsAsPdfWithTheServerStoppedFallsBackToTheLocalListOnYes()
        Dim matter = Guid.NewGuid()
        LeapInstance.Save(Path.Combine(Instance.Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data", "Matters", matter.ToString() & "_DocList.xml"),
                          <Documents><Document><RecordId>1</RecordId><Name>Local lease</Name><Created>2026-03-02</Created><Type>docx</Type><DeleteCode>0</DeleteCode></Document></Documents>)
        Using stopped As New MatterWebApis.MatterWebApiServer()
            _outlook.ListDocumentsAt(stopped.BaseUrl)
        End Using
        Dim rows As String() = Nothing
        Dim questions = AttachmentsAsPdf(Filed("Send the lease offline", "Ann Lee", matter), Nothing, rows, online:=True)

        Assert.Equal({"You are not connected to the internet."}, questions)
        Assert.Equal({"Local lease"}, rows)
    End Sub

    ''' <summary>The user clicks Attachments as PDF in the mail's window, answers Yes to each question (given back) and reads
    ''' the list's columns and rows once no question is up, then cancels it. Online: with the default source (the user's
    ''' chosen source, Local, is back afterwards).</summary>
    Private Function AttachmentsAsPdf(mail As Outlook.MailItem, ByRef columns As String(), ByRef rows As String(), Optional online As Boolean = False) As List(Of String)
        Dim questions As New List(Of String), listColumns As String() = Nothing, listRows As String() = Nothing
        Dim answering = AnswerModalBoxes(Sub(box)
                                 Dim list = box.Controls.Find("lvAttachments", True).OfType(Of ListView)().FirstOrDefault()
                                 If list Is Nothing Then
                                     questions.Add(MessageOf(box))
                                     box.DialogResult = DialogResult.Yes
                                 ElseIf Application.OpenForms.Cast(Of Form)().Count(Function(f) f.Modal) = 1 Then
                                     listColumns = list.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text).ToArray()
                                     listRows = list.Items.Cast(Of ListViewItem)().Select(Function(r) r.Text).ToArray()
                                     box.DialogResult = DialogResult.Cancel
                                 End If
                             End Sub)
        Dim chosen = BrilaTro.My.AutomationSettings.DocListSource
        If online Then BrilaTro.My.AutomationSettings.DocListSource = ElriZa.Services.Contracts.Enums.ElvoBexDocListSource.Server
        Try
            Host.Invoke("Microsoft.Outlook.Mail.Read", "getAttachmentsPDF", "onAction", mail.GetInspector)
        Finally
            BrilaTro.My.AutomationSettings.DocListSource = chosen
            answering.Stop()
        End Try
        columns = listColumns
        rows = listRows
        Return questions
    End Function

    ' Assign to Matter in a mail's window puts up the status window ("Loading Matters...") until the matter dialog hands it
    ' back (that WPF dialog can't open here, and its failure hides the window: the window is put up as that step does);
    ' Assign attachments then shows its own "Loading Matters..." in that window, and does not wait on the window forever.
    <Fact>
    Public Sub AssignAttachmentsWhileTheStatusWindowIsUpUpdatesIt()
        Dim attachment = Path.Combine(Instance.Root, "Lease.txt")
        File.WriteAllText(attachment, "Lease")
        Dim mail = Host.Receive("Lease attached", "Ann Lee", attachment)
        mail.Display()
        BrilaTro.Tools.StatusForm.StatusFormShow("Loading Matters...")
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

    ' With Outlook's address book setting on, opening a mail filed to a matter puts the matter's contacts in Outlook's
    ' address book: the folder "Matter #<file number>" holds one contact for each address of the matter's cards (the
    ' cards on the matter in the instance's database, each card's own file).
    <Fact>
    Public Sub OpeningAFiledMailPutsOneContactPerAddressOfTheMattersCardsInTheAddressBook()
        Dim matter = Guid.NewGuid()
        Dim data = Path.Combine(Instance.Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data")
        Using db As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(Directory.CreateDirectory(Path.Combine(data, "Database")).FullName, "User.db"))
            db.Open()
            Call New Data.SQLite.SQLiteCommand("CREATE TABLE IF NOT EXISTS CardList (CardId TEXT); CREATE TABLE IF NOT EXISTS `Table` (RecordId TEXT, JSName TEXT);
                CREATE TABLE IF NOT EXISTS MatterCards (MatterId TEXT, CardId TEXT, TableId TEXT, SubstitutionTableId TEXT)", db).ExecuteNonQuery()
            For Each card In {("Ms Ann Lee", {"ann@lee.example", "ann.lee@firm.example"}), ("Bob M Ray", {"bob@ray.example"})}
                Dim id = Guid.NewGuid().ToString()
                Dim insert As New Data.SQLite.SQLiteCommand("INSERT INTO CardList VALUES (@card); INSERT INTO MatterCards VALUES (@matter, @card, '12', NULL)", db)
                insert.Parameters.AddWithValue("@card", id)
                insert.Parameters.AddWithValue("@matter", matter.ToString())
                insert.ExecuteNonQuery()
                LeapInstance.Save(Path.Combine(data, "Cards", id & ".xml"), <Card><Description><%= card.Item1 %></Description><WebAddresses>
                    <%= From a In card.Item2 Select <WebAddress><Type>Email</Type><Value><%= a %></Value></WebAddress> %></WebAddresses></Card>)
            Next
        End Using
        Dim setting = BrilaTro.My.OutlookSettings.UseOutlookAddressBook
        BrilaTro.My.OutlookSettings.UseOutlookAddressBook = True
        Try
            Filed("Lease terms", "Ann Lee", matter)
        Finally
            BrilaTro.My.OutlookSettings.UseOutlookAddressBook = setting
        End Try

        Dim folder = Host.Application.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts).Folders("Matter #F-Lease terms")
        Assert.Equal({"ann.lee@firm.example", "ann@lee.example", "bob@ray.example"},
                     folder.Items.Cast(Of Outlook.ContactItem)().Select(Function(c) c.Email1Address).OrderBy(Function(a) a))
        ' The title goes from the first name; a middle initial stays.
        Assert.Equal({"Ann Lee", "Ann Lee", "Bob M Ray"}, folder.Items.Cast(Of Outlook.ContactItem)().Select(Function(c) c.FirstName).OrderBy(Function(a) a))
    End Sub

    ' Assign to Matter on a received mail with an attachment (what the matter dialog hands back) files it for the desktop
    ' program: a Save_Email request with the mail's sender, recipients and matter, beside the mail and its attachment; the
    ' mail moves to the inbound LEAP folder (MoveAssignedEmail, on by default).
    <Fact>
    Public Sub AssigningAReceivedMailFilesItWithItsSenderAndAttachment()
        Dim attachment = Path.Combine(Instance.Root, "Invoice.txt")
        File.WriteAllText(attachment, "Invoice 42")
        Dim mail = Host.Receive("Invoice for the lease", "Ann Lee", attachment)
        Dim matter = Guid.NewGuid()
        Host.Explorer.ClearSelection()
        Host.Explorer.AddToSelection(mail)
        Dim boxes = Answering()
        BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.AssignEmailToMatter(Host.Explorer, matter, "F-201", "", Nothing, False)
        boxes.User.Stop()
        Assert.Empty(boxes.Texts)

        Dim filed = SavedEmail("Invoice for the lease")
        Assert.Equal({"Received", "Received", "ann.lee@example.com", "Ann Lee", "user@localhost", matter.ToString(), "F-201"},
                     {filed.<Status>.Value, filed.<Sent_or_Received>.Value, filed.<E_Mail_Address_Sender>.Value, filed.<E_Mail_Address_Sender_Name>.Value,
                      filed.<E_Mail_Address_To>.Value, filed.<MatterId>.Value, filed.<Matter_File_Number>.Value})
        Dim folder = Path.GetDirectoryName(filed.@file)
        Assert.True(File.Exists(Path.Combine(folder, "MSG.MSG")))
        Assert.Equal("Invoice 42", File.ReadAllText(Path.Combine(folder, filed...<Attachment>.Single().@File_Name)))
        Assert.Equal("Inbound LEAP Matter Based Emails", Host.Application.Session.GetItemFromID(mail.EntryID).Parent.Name)
    End Sub

    ' Assign to Matter into one of the matter's folders (what the matter dialog hands back) files the mail in that folder:
    ' its Save_Email request names the folder.
    <Fact>
    Public Sub AssigningAReceivedMailToAMattersFolderFilesItInThatFolder()
        Dim mail = Host.Receive("Lease plan", "Ann Lee")
        Dim folder = Guid.NewGuid().ToString()
        Host.Explorer.ClearSelection()
        Host.Explorer.AddToSelection(mail)
        Dim boxes = Answering()
        BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.AssignEmailToMatter(Host.Explorer, Guid.NewGuid(), "F-203", folder, Nothing, False)
        boxes.User.Stop()
        Assert.Empty(boxes.Texts)

        Assert.Equal(folder, SavedEmail("Lease plan").<FolderId>.Value)
    End Sub

    ' A new mail to one To and one CC address, assigned to a matter of the user's matter list in its window and then sent,
    ' is filed once sent: Save_Email with its recipients and the current user as its sender.
    <Fact>
    Public Sub SendingAMailOnAMatterFilesItWithItsRecipients()
        Dim matter = ListedMatter("F-202")
        Dim mail As Outlook.MailItem = Host.Application.CreateItem(Outlook.OlItemType.olMailItem)
        mail.Subject = "Offer to settle"
        mail.To = "bob@ray.example"
        mail.CC = "cy@lee.example"
        mail.Display()
        Dim boxes = Answering()
        BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.AssignToMatter(mail, BrilaTro.OfficeApplications.Outlook.Emails.EmailEvents.LaunchInspectorEmailAssignment,
                                                                               matter, "F-202", "", False, False, "")
        mail.Send()
        boxes.User.Stop()
        Assert.Empty(boxes.Texts)

        Dim filed = SavedEmail("Offer to settle")
        Assert.Equal({"Sent Successfully", "bob@ray.example", "cy@lee.example", "user@localhost"},
                     {filed.<Status>.Value, filed.<E_Mail_Address_To>.Value, filed.<E_Mail_Address_CC>.Value, filed.<E_Mail_Address_Sender>.Value})
    End Sub

    ''' <summary>The user at the screen: each modal box is read (its message, or a form's title) and closed.</summary>
    Private Function Answering() As (User As Windows.Forms.Timer, Texts As List(Of String))
        Dim texts As New List(Of String)
        Dim user = AnswerModalBoxes(Sub(box)
                                        texts.Add(If(MessageOf(box), box.Text))
                                        box.Close()
                                    End Sub)
        Return (user, texts)
    End Function

    ''' <summary>The one Save_Email request written for the mail of that subject (its file in the attribute "file").</summary>
    Private Function SavedEmail(subject As String) As XElement
        Return Directory.GetFiles(Instance.Root, "XML.xml", SearchOption.AllDirectories).
            Select(Function(f)
                       Dim x = XElement.Load(f)
                       x.SetAttributeValue("file", f)
                       Return x
                   End Function).
            Single(Function(x) x.<Action>.Value = "Save_Email" AndAlso x.<Subject>.Value = subject)
    End Function

    ''' <summary>The text of the status window (it runs on a thread of its own), Nothing while none is up.</summary>
    Private Function StatusShown() As String
        Dim window = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "fStatus")
        Return window?.Controls.Find("lblText", True).FirstOrDefault()?.Text
    End Function

End Class
