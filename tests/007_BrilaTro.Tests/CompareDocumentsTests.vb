Imports System.IO
Imports Microsoft.Extensions.DependencyInjection
Imports Xunit

''' <summary>The desktop program's Compare_Documents request: Word compares the open LEAP document with the copy it names.</summary>
Public Class CompareDocumentsTests

    <Fact>
    Public Sub TheComparisonShowsTheCopysWordsBesideTheOriginalOnes()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim oWord As New Microsoft.Office.Interop.Word.Application()
        OfficeApplications.Word.Word.WordApplication = oWord
        Dim oTalveRex As New TalveRexument() With {.WordDocument = oWord.Documents.Add(), .InternalGUID = Guid.NewGuid()}
        oTalveRex.WordDocument.Content.Text = "The sale settles on 1 May."
        Dim sCopy As String = Path.Combine(Path.GetTempPath(), $"copy_{Guid.NewGuid():N}.doc")
        File.WriteAllText(sCopy, "The sale settles on 3 May.")
        OfficeApplications.Word.Word.DocumentCollection.Add(oTalveRex)
        Try
            Assert.Equal(LEAPFunctionResult.Success, WordUpdateDocument.CompareDocuments(
                <LEAP_Data><LEAP_GUID><%= oTalveRex.InternalGUID %></LEAP_GUID><Saved_Copy_Path><%= sCopy %></Saved_Copy_Path></LEAP_Data>))
            oWord.ActiveDocument.SaveAs2(sCopy)
            Dim oResult As XElement = XElement.Load(sCopy)
            Dim sText As String = oResult.<text>.Value
            Assert.Equal("The sale settles on 1 3 May.", sText)
            Assert.Equal({"delete 1 ", "insert 3 "}, oResult.<revision>.Select(Function(r) r.@type & " " & sText.Substring(CInt(r.@start), CInt(r.@end) - CInt(r.@start))).ToArray())
        Finally
            OfficeApplications.Word.Word.DocumentCollection.Remove(oTalveRex)
            File.Delete(sCopy)
        End Try
    End Sub

End Class
