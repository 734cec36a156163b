Imports System.IO
Imports Outlook = Microsoft.Office.Interop.Outlook

' The run of the host example: two received mails, a draft, a task, an appointment and two appointments on a matter; the
' user works on them through the add-in's ribbon; afterwards the items are written to the folder given (as the stand-in
' saves them) and what the add-in keeps on each is printed.
'   mono DalvaZaHost.exe <folder> <seconds>: no user steps; Outlook stays up that long for the requests of the desktop
'   program and of the Word add-in (e.g. Email as PDF), then the items it holds (open, drafts, sent) and their
'   attachments are written out.
Module Program

    Private Sub Step_(host As OutlookHost, what As String, ribbonId As String, controlId As String, context As Object)
        Console.Write($"{what}: {ribbonId} / {controlId} -> {host.CallbackName(ribbonId, controlId, "onAction")} ... ")
        Try
            host.Invoke(ribbonId, controlId, "onAction", context)
            Console.WriteLine("done")
        Catch ex As Exception
            Console.WriteLine("failed: " & If(ex.InnerException, ex).Message)
        End Try
    End Sub

    Private Sub Show(host As OutlookHost, item As Object)
        Dim props As New List(Of String)
        For Each p As Outlook.UserProperty In item.UserProperties
            props.Add($"{p.Name}={p.Value}")
        Next
        Console.WriteLine($"  '{item.Subject}' ({TypeName(item)}) categories [{item.Categories}] recipients [{String.Join("; ", CType(item.Recipients, IEnumerable).OfType(Of Outlook.Recipient).Select(Function(r) r.Address))}] {String.Join(", ", props)}")
    End Sub

    ''' <summary>The file an item is saved to: its subject, with "_" for a character a file name can't hold ("/").</summary>
    Private Function ItemFile(folder As String, item As Object) As String
        Return Path.Combine(folder, String.Join("_", CStr(item.Subject).Split(Path.GetInvalidFileNameChars())) & ".xml")
    End Function

    Function Main(args As String()) As Integer
        Dim folder = Path.GetFullPath(If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "DalvaZaHost")))
        Directory.CreateDirectory(folder)
        Dim attachment = Path.Combine(folder, "Invoice.txt")
        File.WriteAllText(attachment, "Invoice 42")

        ' The user at the screen: a modal box the add-in shows (a message, a form) is read out and closed.
        AnswerModalBoxes()
        Dim host As New OutlookHost()
        Console.WriteLine("add-in active: " & DalvaZa.ThisAddIn.AddinActive)
        If args.Length > 1 Then Return Serve(host, folder, CInt(args(1)))
        For Each id In OutlookHost.RibbonIds
            Console.WriteLine($"GetCustomUI({id}): {If(host.RibbonXml(id)?.Descendants().Count(), 0)} elements")
        Next

        Dim mail1 = host.Receive("Contract draft", "Ann Lee", attachment)
        Dim mail2 = host.Receive("Settlement offer", "Bob Ray")
        Dim task As Outlook.TaskItem = host.Application.CreateItem(Outlook.OlItemType.olTaskItem)
        task.Subject = "Call the client"
        task.Save()

        Dim appointment As Outlook.AppointmentItem = host.Application.CreateItem(Outlook.OlItemType.olAppointmentItem)
        appointment.Subject = "Meeting without a matter"
        appointment.Display()
        Step_(host, "remove an item with no matter from its matter", "Microsoft.Outlook.Appointment", "TabMeetingGrpRenmeNia_btnRemoveFromMatter", appointment.GetInspector)
        appointment.Close(Outlook.OlInspectorClose.olSave)

        mail1.Display()
        Step_(host, "add a time entry", "Microsoft.Outlook.Mail.Read", "TabReadMessageGrpRenmeNia_btnAddTimeEntry", mail1.GetInspector)
        mail1.Close(Outlook.OlInspectorClose.olSave)

        Dim draft As Outlook.MailItem = host.Application.CreateItem(Outlook.OlItemType.olMailItem)
        draft.Subject = "To the client"
        draft.Display()
        Step_(host, "matter contacts as recipients", "Microsoft.Outlook.Mail.Compose", "TabNewMailMessageGrpRenmeNia_btnSelectMatterContact", draft.GetInspector)

        For Each mail In {mail1, mail2}
            Try
                host.Explorer.AddToSelection(mail)
            Catch ex As Exception ' the add-in's SelectionChange handler failing, as Outlook would swallow it
                Console.WriteLine($"selecting '{mail.Subject}': SelectionChange failed: {ex.Message}")
            End Try
        Next
        Step_(host, "assign two emails", "Microsoft.Outlook.Explorer", "TabMailGrpRenmeNia_btnAssignedToMatter", host.Explorer)
        Step_(host, "save an attachment to the matter", "Microsoft.Outlook.Explorer", "btnAttachments_AssignAttachments", host.Explorer)

        task.Display()
        Step_(host, "assign a task", "Microsoft.Outlook.Task", "btnTask_MatterAdd", task.GetInspector)

        ' Two appointments the desktop program makes on a matter (its Create_Appointment request, as 007's request handler
        ' hands it on), each open in its window: the user adds a video conference to each, then moves the second on an hour
        ' and saves it. The meetings are the meetings API's at DNSConfig's ObvoLioIntegratorURL (which prints them), made with
        ' the sign-in token that the desktop program gives Outlook's main process.
        host.RecordOrigin()
        Dim conferences As New List(Of Outlook.AppointmentItem)
        For Each subject In {"Settlement conference", "Mediation"}
            BrilaTro.OfficeApplications.Outlook.Appointments.OutlookAppointment.CreateAppointment(
                <Create_Appointment><MatterId>7a1b2c3d-0000-4000-8000-000000000042</MatterId><AppointmentInformation>
                    <Subject><%= subject %></Subject><Location>Room 4</Location>
                    <Start_DateTime><%= Today.AddDays(1).AddHours(10).ToString("s") %></Start_DateTime>
                    <End_DateTime><%= Today.AddDays(1).AddHours(11).ToString("s") %></End_DateTime></AppointmentInformation></Create_Appointment>)
            conferences.Add(host.Application.ActiveInspector().CurrentItem)
            Step_(host, $"video conference on '{subject}'", "Microsoft.Outlook.Appointment", "TabMeetingGrpRenmeNia_btnVideoConference", conferences.Last().GetInspector)
            Console.WriteLine("  location: " & conferences.Last().Location)
        Next
        Dim moved = conferences.Last()
        moved.Start = moved.Start.AddHours(1)
        moved.End = moved.End.AddHours(1)
        moved.Save()
        Console.WriteLine($"moved '{moved.Subject}' to {moved.Start:s} and saved")

        Console.WriteLine("items:")
        For Each item As Object In New Object() {mail1, mail2, draft, task, appointment}.Concat(conferences)
            Show(host, item)
            item.SaveAs(ItemFile(folder, item))
        Next
        Console.WriteLine("ribbon invalidations: " & host.UI.Invalidations)
        Try
            host.Shutdown()
        Catch ex As Exception ' Mono releases no COM object of the stand-in
            Console.WriteLine("Shutdown failed: " & ex.Message)
        End Try
        Return 0
    End Function

    Private Function Serve(host As OutlookHost, folder As String, seconds As Integer) As Integer
        Console.WriteLine($"Outlook (process {Process.GetCurrentProcess().Id}) serves requests for {seconds} s")
        Dim until = Now.AddSeconds(seconds)
        While Now < until
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(100)
        End While
        Console.WriteLine("items:")
        Dim items = host.Application.Inspectors.Cast(Of Outlook.Inspector)().Select(Function(i) i.CurrentItem).ToList()
        For Each f In {Outlook.OlDefaultFolders.olFolderDrafts, Outlook.OlDefaultFolders.olFolderSentMail}
            items.AddRange(host.Application.Session.GetDefaultFolder(f).Items.Cast(Of Object)().Where(Function(i) Not items.Contains(i)))
        Next
        For Each item In items
            Show(host, item)
            For Each a As Outlook.Attachment In item.Attachments
                Console.WriteLine($"    attachment {a.DisplayName} ({a.Size} bytes)")
                a.SaveAsFile(Path.Combine(folder, a.FileName))
            Next
            item.SaveAs(ItemFile(folder, item))
        Next
        Return 0
    End Function

End Module
