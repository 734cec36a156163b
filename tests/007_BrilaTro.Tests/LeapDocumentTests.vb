Imports Microsoft.Extensions.DependencyInjection
Imports Xunit

''' <summary>
''' A LEAP document carries its id (LEAP_GUID) in its own custom XML part; the insert pane finds the document's matter
''' through it.
''' </summary>
Public Class LeapDocumentTests

    <Fact>
    Public Sub TheIdWrittenToTheDocumentsPartFindsItsMatter()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim oMatter As Guid = Guid.NewGuid()
        Dim oTalveRex As New TalveRexument() With {.WordDocument = New Microsoft.Office.Interop.Word.Application().Documents.Add(), .InternalGUID = Guid.NewGuid()}
        oTalveRex.ParseXML(<LEAP_Data><MatterId><%= oMatter %></MatterId></LEAP_Data>)
        WordCustomPart.LEAPWordCustomPartTools.WriteOneElement(oTalveRex.LEAPWordCustomPart, "LEAP_GUID", oTalveRex.InternalGUID.ToString())
        OfficeApplications.Word.Word.DocumentCollection.Add(oTalveRex)
        Try
            Assert.Equal(oMatter, OfficeApplications.Word.Word.GetDocumentMatterGUID(oTalveRex.WordDocument))
            Assert.Equal(1, oTalveRex.WordDocument.CustomXMLParts.Count)
        Finally
            OfficeApplications.Word.Word.DocumentCollection.Remove(oTalveRex)
        End Try
    End Sub

    <Fact>
    Public Sub ReleasedFieldsAreReadAgainForTheDocumentVariableNames()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim oWord As New Microsoft.Office.Interop.Word.Application()
        OfficeApplications.Word.Word.WordApplication = oWord
        Dim oTalveRex As New TalveRexument() With {.WordDocument = oWord.Documents.Add()}
        oTalveRex.WordDocument.Fields.Add(oTalveRex.WordDocument.Content, Microsoft.Office.Interop.Word.WdFieldType.wdFieldDocVariable, "JS.Client.Name \* MERGEFORMAT")
        Assert.Equal({"JS.Client.Name"}, oTalveRex.JSDocVariables)
        oTalveRex.ReleaseDocumentFieldsComRefs()
        Assert.Equal({"JS.Client.Name"}, oTalveRex.JSDocVariables)
    End Sub

End Class
