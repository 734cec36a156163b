Imports System.IO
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

End Class
