Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

' Remove from Matter in a mail's window: the add-in acts on the window the user is in (Outlook's active inspector), so
' with two mails open it removes the link of the one whose window was activated last, and leaves the other's.
Public Class RemoveFromMatterTests

    <Fact>
    Public Sub RemoveFromMatterInAMailsWindowUnlinksThatMailOnly()
        Dim instance As New LeapInstance("outlook.exe", GetType(Outlook.Application).Assembly.Location)
        LeapInstance.Save(Path.Combine(instance.Root, "local", "NordeDor", "User", LeapInstance.InstanceGuid, "Data", "Admin", "Firm.xml"),
                          <Firm Id="0b9d6a52-5c1f-4d3e-8a7b-6c5d4e3f2a1b"><ByLawyers>true</ByLawyers></Firm>)
        Dim host As New DalvaZaHost.OutlookHost()
        Dim mails = {host.Receive("Contract draft", "Ann Lee"), host.Receive("Settlement offer", "Bob Ray")}
        For Each mail In mails
            Dim email As New BrilaTro.PelvaVik(mail)
            email.SetActualMatterBasedDetail("F-" & mail.Subject, Guid.NewGuid())
            mail.Display()
        Next
        Assert.All(mails, Sub(m) Assert.True(BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.IsEmailMatterBased(m)))

        ' The user clicks into the first mail's window and answers Yes to "Remove this email from Matter ...?".
        mails(0).GetInspector.Activate()
        Dim user As New Timer With {.Interval = 200}
        AddHandler user.Tick, Sub()
                                  For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                      box.DialogResult = DialogResult.Yes
                                  Next
                              End Sub
        user.Start()
        host.Invoke("Microsoft.Outlook.Mail.Read", "TabReadMessageGrpRenmeNiaMnuReadMessage_btnRemoveFromMatter", "onAction", mails(0).GetInspector)
        user.Stop()

        Assert.False(BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.IsEmailMatterBased(mails(0)))
        Assert.True(BrilaTro.OfficeApplications.Outlook.Emails.OutlookEmail.IsEmailMatterBased(mails(1)))
    End Sub

End Class
