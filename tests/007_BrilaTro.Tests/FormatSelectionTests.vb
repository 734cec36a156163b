Imports Microsoft.Extensions.DependencyInjection
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Format on a selected content control: a conditional field or an unbound field is refused, and nothing is handed on
''' to format.
''' </summary>
Public Class FormatSelectionTests

    <Fact>
    Public Sub ARefusedControlIsNotHandedOnToFormat()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim oWord As New Word.Application()
        OfficeApplications.Word.Word.WordApplication = oWord
        Dim oTalveRex As New TalveRexument() With {.WordDocument = oWord.Documents.Add()}
        oTalveRex.WordDocument.Content.Text = "Client: Ann Lee"
        Dim oControl As Word.ContentControl = oTalveRex.WordDocument.ContentControls.Add(Word.WdContentControlType.wdContentControlRichText, oTalveRex.WordDocument.Range(8, 15))
        ' The user closes each message box the refusal shows.
        Dim oUser = AnswerModalBoxes(Sub(oBox) oBox.Close())
        Try
            oTalveRex.WordDocument.Range(10, 10).Select()
            oControl.Title = "LEAPConditionalField_1"
            Assert.Null(OfficeApplications.Word.WordMiscellaneous.GetFormatContentControlSelection(oTalveRex))
            oControl.Title = "Client"
            oControl.Tag = "formtextbox"
            Assert.Null(OfficeApplications.Word.WordMiscellaneous.GetFormatContentControlSelection(oTalveRex))
            oControl.Tag = "Client_Name"
            Assert.Same(oControl, OfficeApplications.Word.WordMiscellaneous.GetFormatContentControlSelection(oTalveRex))
        Finally
            oUser.Stop()
        End Try
    End Sub

End Class
