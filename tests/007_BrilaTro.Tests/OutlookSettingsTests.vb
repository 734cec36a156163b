Imports Xunit
Imports Outlook = BrilaTro.My.OutlookSettings

''' <summary>
''' The Outlook options the user saves are those read at the next start.
''' </summary>
Public Class OutlookSettingsTests

    <Fact>
    Public Sub SavedAutotimeOptionsAreReadBack()
        Dim oSettings As XElement = <AutomationSettings/>
        Try
            ' A first start reads the built-in defaults: autotime for attachments is off.
            Outlook.ReadOutlookSettings(XElement.Parse(Global.BrilaTro.My.Resources.DefaultAutomationSettings))
            Assert.False(Outlook.EnableAutotimeForAttachments)

            Outlook.MaxActivityPropertyTime = 120
            Outlook.PreviewMailAutotimeEntryMinSeconds = 30
            Outlook.SaveOutlookSettings(oSettings)

            ' The next start begins from the built-in values.
            Outlook.EnableAutotimeForAttachments = True
            Outlook.MaxActivityPropertyTime = 360
            Outlook.PreviewMailAutotimeEntryMinSeconds = 10
            Outlook.ReadOutlookSettings(XElement.Parse(oSettings.ToString()))

            Assert.False(Outlook.EnableAutotimeForAttachments)
            Assert.Equal(120, Outlook.MaxActivityPropertyTime)
            Assert.Equal(30, Outlook.PreviewMailAutotimeEntryMinSeconds)
        Finally
            Outlook.ReadOutlookSettings(XElement.Parse(Global.BrilaTro.My.Resources.DefaultAutomationSettings))
        End Try
    End Sub

End Class
