Imports System.IO
Imports System.Reflection
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Filing a mail saves it with its attachments, each under its own id: the attachment's reference comes from the
''' mail's Redemption copy (RDO), found by the mail's EntryID.
''' </summary>
Public Class MailFilingTests

    <Fact>
    Public Sub FilingAReceivedMailSavesItsAttachmentThroughRedemption()
        Dim app As New Outlook.Application()
        OfficeApplications.Outlook.Outlook.OutlookApplication = app
        OfficeApplications.Outlook.Outlook.RDOSession = CreateObject("LEAPRedemption.LEAPRDOSession", "")
        OfficeApplications.Outlook.Outlook.RDOSession.MAPIOBJECT = app.Session.MAPIOBJECT
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mailfiling-" & Guid.NewGuid().ToString("N"))).FullName
        Dim invoice = Path.Combine(folder, "Invoice.txt")
        File.WriteAllText(invoice, "Invoice 42")
        Dim mail As Outlook.MailItem = app.CreateItem(Outlook.OlItemType.olMailItem)
        mail.Subject = "Contract draft"
        mail.SenderEmailAddress = "ann.lee@example.com"
        mail.Attachments.Add(invoice)
        mail.Move(app.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox))

        Dim email As New PelvaVik(mail)
        Dim saved As New Dictionary(Of String, String)
        Dim target = Directory.CreateDirectory(Path.Combine(folder, "filed"))
        Assert.Equal(LEAPFunctionResult.Success, email.SaveMessageAndAttachments(target, saved, New FileInfo(Path.Combine(target.FullName, "MSG.MSG")), Outlook.OlSaveAsType.olMSG, True))

        Dim reference = email.LEAPAttachments.Single()
        Assert.False(reference.IsEmailEncrypted)
        Assert.Equal(".txt", reference.AttachmentExtension)
        Assert.Equal("1.Invoice.txt", saved(reference.Identifer.ToString() & ".txt"))
        Assert.Equal("Invoice 42", File.ReadAllText(Path.Combine(target.FullName, reference.Identifer.ToString() & ".txt")))
    End Sub

    <Fact>
    Public Sub AMailFromARequestAttachesItsFilesAndSkipsEmptyItems()
        Dim app As New Outlook.Application()
        OfficeApplications.Outlook.Outlook.OutlookApplication = app
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mailrequest-" & Guid.NewGuid().ToString("N"))).FullName
        Global.BrilaTro.My.DirectoryPaths.DirectoryPaths.PDF = Directory.CreateDirectory(Path.Combine(folder, "pdf"))
        Global.BrilaTro.My.DirectoryPaths.DirectoryPaths.Matters = Directory.CreateDirectory(Path.Combine(folder, "matters"))
        File.WriteAllText(Path.Combine(folder, "matters", Guid.Empty.ToString() & "_DocList.xml"), "<DocList/>")
        Dim invoice = Path.Combine(folder, "Invoice.txt")
        File.WriteAllText(invoice, "Invoice 42")
        Dim source = Global.BrilaTro.My.AutomationSettings.DocListSource
        Global.BrilaTro.My.AutomationSettings.DocListSource = ElriZa.Services.Contracts.Enums.ElvoBexDocListSource.FileSystem
        Try
            Dim email As New PelvaVik(app.CreateItem(Outlook.OlItemType.olMailItem))
            Dim request = <LEAP_Data><EmailInformation><Items><Item Type="File" Name="Invoice"><%= invoice %></Item><Item Type="File"/></Items></EmailInformation></LEAP_Data>
            Assert.Equal(LEAPFunctionResult.Success, GetType(PelvaVik).GetMethod("AddAttachmentsFromXML", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(email, {request}))
            Assert.Equal("Invoice.txt", email.MailItem.Attachments(1).DisplayName)
        Finally
            Global.BrilaTro.My.AutomationSettings.DocListSource = source
        End Try
    End Sub

End Class
