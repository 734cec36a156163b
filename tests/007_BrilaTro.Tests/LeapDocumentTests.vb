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

    <Fact>
    Public Sub APrecedentSaveRefusedForItsMissingBodyBookmarkShowsTheSignatureFieldsAgain()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection() _
            .AddSingleton(Of Global.ICustomXmlService)(New ElriZa.Services.CustomXmlService(Nothing)) _
            .AddSingleton(Of ElriZa.Services.Interfaces.IAutomationSettingsService)(New ElriZa.Services.AutomationSettingsService(New ElriZa.Services.LeapPathService())) _
            .BuildServiceProvider()
        Dim oWord As New Microsoft.Office.Interop.Word.Application()
        OfficeApplications.Word.Word.WordApplication = oWord
        Global.BrilaTro.My.DirectoryPaths.DirectoryPaths.UserInstance = New IO.DirectoryInfo(IO.Path.GetTempPath())
        Dim oTalveRex As New TalveRexument() With {.WordDocument = oWord.Documents.Add(), .InternalGUID = Guid.NewGuid(), .IsESignatureFieldsVisible = True}
        oTalveRex.ParseXML(<LEAP_Data><Precedent>True</Precedent><Body_Bookmark_Exists>True</Body_Bookmark_Exists></LEAP_Data>)
        ' The user closes the message that the BODY bookmark is missing.
        Dim oUser = AnswerModalBoxes(Sub(oBox) oBox.Close())
        Try
            Assert.Equal(LEAPFunctionResult.Failure, OfficeApplications.Word.WordMiscellaneous.WordAutoSaveDocument(oTalveRex, False))
            Assert.True(oTalveRex.IsESignatureFieldsVisible)
        Finally
            oUser.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AMergeFieldInAHeaderTextBoxIsCountedOnce()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim oWord As New Microsoft.Office.Interop.Word.Application()
        OfficeApplications.Word.Word.WordApplication = oWord
        Dim oDoc As Microsoft.Office.Interop.Word.Document = oWord.Documents.Add()
        Dim oHeader = oDoc.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
        oHeader.Range.Text = "Letterhead"
        ' A text box anchored in the header, its text a story of its own (5, a text frame story), put in the Word stand-in as a file would hold it.
        Dim oInternal = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim oStory = Activator.CreateInstance(oDoc.GetType().Assembly.GetType("Microsoft.Office.Interop.Word.Story"), oDoc, CType(5, Microsoft.Office.Interop.Word.WdStoryType), "Client ")
        Dim NewRange = Function(iStart As Integer, iEnd As Integer) CType(Activator.CreateInstance(GetType(Microsoft.Office.Interop.Word.Range), oInternal, Nothing, {oStory, iStart, iEnd}, Nothing), Microsoft.Office.Interop.Word.Range)
        oDoc.Fields.Add(NewRange(7, 7), Microsoft.Office.Interop.Word.WdFieldType.wdFieldMergeField, "Client_Name")
        Dim oShape As New Microsoft.Office.Interop.Word.Shape()
        GetType(Microsoft.Office.Interop.Word.Shape).GetProperty("Anchor").SetValue(oShape, oHeader.Range)
        GetType(Microsoft.Office.Interop.Word.Shape).GetProperty("TextFrame").SetValue(oShape, Activator.CreateInstance(GetType(Microsoft.Office.Interop.Word.TextFrame), oInternal, Nothing, {NewRange(0, 7)}, Nothing))
        GetType(Microsoft.Office.Interop.Word.Shapes).GetField("Items", oInternal).GetValue(oDoc.Shapes).Add(oShape)

        Assert.Equal(1, New TalveRexument() With {.WordDocument = oDoc}.MergeFieldCount)
    End Sub

    <Fact>
    Public Sub TheAccountingAndFieldsPartsAreAddedOnceUnderTheNamespacesTheyAreLookedUpBy()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim oTalveRex As New TalveRexument() With {.WordDocument = New Microsoft.Office.Interop.Word.Application().Documents.Add()}
        For i As Integer = 1 To 2
            Assert.Equal("http://LEAPAccountingData.com", oTalveRex.DocumentAccountingCustomPart.NamespaceURI)
            Assert.Equal("http://TalveRexumentFields.com", oTalveRex.DocumentFieldsCustomPart.NamespaceURI)
        Next
        Assert.Equal(2, oTalveRex.WordDocument.CustomXMLParts.Count)
    End Sub

    <Fact>
    Public Sub ATableFieldNodeWithoutItsContentControlIsCleanedUp()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim oDoc As Microsoft.Office.Interop.Word.Document = New Microsoft.Office.Interop.Word.Application().Documents.Add()
        oDoc.Content.Text = "Fees table"
        oDoc.ContentControls.Add(Microsoft.Office.Interop.Word.WdContentControlType.wdContentControlRichText, oDoc.Range(0, 4)).Tag = "LEAPTableField-t1"
        Dim oPart = oDoc.CustomXMLParts.Add("<LEAPWordTableFields xmlns=""http://LEAPWordTableFields.com""><LEAPTableField-t1 Id=""t1""/><LEAPTableField-t2 Id=""t2""/></LEAPWordTableFields>")
        Call New TalveRexument() With {.WordDocument = oDoc}.CleanUpLeapWordTableFields()
        Assert.Equal({"LEAPTableField-t1"}, oPart.DocumentElement.ChildNodes.Cast(Of Microsoft.Office.Core.CustomXMLNode)().Select(Function(n) n.BaseName).ToArray())
    End Sub

End Class
