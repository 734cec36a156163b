Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Microsoft.Extensions.DependencyInjection
Imports Xunit

''' <summary>
''' The field integrity check reads the MERGEFIELD names of a .docx before Word opens it: simple and
''' complex fields, in the body and in headers; a document without fields is marked empty.
''' </summary>
Public Class FieldIntegrityTests

    Public Sub New()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
    End Sub

    Private Shared Function Docx(ByVal oBody As Body, Optional ByVal oHeader As Header = Nothing) As Byte()
        Using oStream As New MemoryStream()
            Using oDocument = WordprocessingDocument.Create(oStream, WordprocessingDocumentType.Document)
                Dim oMain = oDocument.AddMainDocumentPart()
                oMain.Document = New Document(oBody)
                If oHeader IsNot Nothing Then oMain.AddNewPart(Of HeaderPart)().Header = oHeader
            End Using
            Return oStream.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub FindsSimpleAndComplexMergeFieldsInBodyAndHeader()
        Dim oBody As New Body(
            New Paragraph(New SimpleField() With {.Instruction = " MERGEFIELD Client_Name \* MERGEFORMAT "}),
            New Paragraph(New Run(New FieldChar() With {.FieldCharType = FieldCharValues.Begin}),
                          New Run(New FieldCode(" MERGEFIELD  Matter_No ")),
                          New Run(New FieldChar() With {.FieldCharType = FieldCharValues.End})))
        Dim oHeader As New Header(New Paragraph(New SimpleField() With {.Instruction = "MERGEFIELD Firm_Name"}))
        Dim oTalveRex As New TalveRexument()
        Assert.Equal(LEAPFunctionResult.Success, OfficeApplications.Word.OOXMLWordFieldIntegrityCheck.ScanFromPackageBytes(Docx(oBody, oHeader), oTalveRex))
        Assert.Equal({"Client_Name", "Firm_Name", "Matter_No"}, oTalveRex.PreOpenMergeFieldNames.OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub ADocumentWithoutFieldsScansEmptyAndBrokenBytesFail()
        Dim oTalveRex As New TalveRexument()
        Assert.Equal(LEAPFunctionResult.Success, OfficeApplications.Word.OOXMLWordFieldIntegrityCheck.ScanFromPackageBytes(Docx(New Body(New Paragraph(New Run(New Text("plain"))))), oTalveRex))
        Assert.Empty(oTalveRex.PreOpenMergeFieldNames)
        Assert.Equal(LEAPFunctionResult.Failure, OfficeApplications.Word.OOXMLWordFieldIntegrityCheck.ScanFromPackageBytes({1, 2, 3}, oTalveRex))
        Assert.Null(oTalveRex.PreOpenMergeFieldNames)
    End Sub

    <Fact>
    Public Sub AFieldCodesKeywordIsDroppedWhateverItsCase()
        Dim sFormat As String = String.Empty
        Dim sName As String = " mergefield Client_Name \* Upper "
        Assert.Equal(LEAPFunctionResult.Success, OfficeApplications.Word.WordMiscellaneous.GetFieldNameAndFormatSwitch(sFormat, sName))
        Assert.Equal("Client_Name", sName)
        Assert.Equal("\* Upper", sFormat)
    End Sub

End Class
