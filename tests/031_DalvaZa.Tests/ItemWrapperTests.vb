Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

' The wrapper the add-in puts on each mail window Outlook opens: it hands the mail's and the window's events to the
' automation and lets the mail go when its window closes (a sent mail's window closes with the send).
Public Class ItemWrapperTests

    <Fact>
    Public Sub AMailsWrapperLetsTheMailGoWhenItsWindowClosesOnSend()
        Dim app As New Outlook.Application()
        Dim mail As Outlook.MailItem = app.CreateItem(Outlook.OlItemType.olMailItem)
        mail.Subject = "To the client"
        mail.Display()
        Dim wrapper As New DalvaZa.Outlook2013Email With {.MailItem = mail, .Inspector = mail.GetInspector}
        mail.Save()
        Assert.Same(mail, wrapper.MailItem)

        mail.Recipients.Add("client@example.com")
        mail.Send()

        Assert.Null(wrapper.MailItem)
        Assert.Null(wrapper.Inspector)
    End Sub

End Class
