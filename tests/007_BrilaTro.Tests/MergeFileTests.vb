Imports System.IO
Imports Microsoft.Extensions.DependencyInjection
Imports Xunit

''' <summary>The LEAP merge file (tab-separated, a header row of field names, then one row per record).</summary>
Public Class MergeFileTests

    Private Shared Function WriteMergeFile(ByVal sContent As String) As String
        Dim sPath As String = Path.Combine(Path.GetTempPath(), $"merge_{Guid.NewGuid():N}.txt")
        File.WriteAllText(sPath, sContent)
        Return sPath
    End Function

    <Fact>
    Public Sub ReadsFieldsAndRecordsOfAMergeFile()
        Dim sPath = WriteMergeFile("Client_Name" & vbTab & "Matter_No" & vbCrLf & "Smith" & vbTab & "M-1" & vbCrLf & "Jones" & vbTab & "M-2" & vbCrLf)
        Using oMerge As New DorvoVio(sPath)
            Assert.Equal(2, oMerge.Fields.Count)
            Assert.Equal(2, oMerge.RecordCount)
            Assert.Equal(1, oMerge.ContainsField("matter_no"))
            Assert.Equal({"M-1", "M-2"}, oMerge.Fields(1).FieldValues.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub QuotedValueKeepsItsLineBreaksAndAMissingFieldIsMinusOne()
        Dim sPath = WriteMergeFile("Address" & vbTab & "Name" & vbCrLf & """1 Main St" & vbCrLf & "Sydney""" & vbTab & """Smith""" & vbCrLf)
        Using oMerge As New DorvoVio(sPath)
            Assert.Equal(1, oMerge.RecordCount)
            Assert.Equal("1 Main St" & vbCrLf & "Sydney", oMerge.Fields(0).FieldValues(0).Replace(vbLf, vbCrLf).Replace(vbCr & vbCr, vbCr))
            Assert.Equal(-1, oMerge.ContainsField("Matter_No"))
        End Using
    End Sub

    <Fact>
    Public Sub ARowWiderThanTheHeaderIsRejected()
        Dim sPath = WriteMergeFile("Name" & vbCrLf & "Smith" & vbTab & "Extra" & vbCrLf)
        Assert.Throws(Of BrilaTroException)(Function() New DorvoVio(sPath))
    End Sub

    <Fact>
    Public Sub SavedFileReloadsWithValuesInTheirColumns()
        Dim sPath = WriteMergeFile("Name" & vbTab & "Matter_No" & vbCrLf)
        Using oMerge As New DorvoVio(sPath)
            oMerge.Fields(0).FieldValues.Add("Smith")
            oMerge.Fields(1).FieldValues.AddRange({"M-1", "M-2"})
            Assert.Equal(LEAPFunctionResult.Success, oMerge.Save())
        End Using
        Using oMerge As New DorvoVio(sPath)
            Assert.Equal({"Smith", ""}, oMerge.Fields(0).FieldValues.ToArray())
            Assert.Equal({"M-1", "M-2"}, oMerge.Fields(1).FieldValues.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ALongFieldNameShortenedForWordXPIsRestoredByTheReversePass()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Global.BrilaTro.My.DirectoryPaths.DirectoryPaths.CDEUser = New DirectoryInfo(Path.GetTempPath())
        Const sLong As String = "Client__Full_Legal_Name_Of_The_First_Party"
        Dim oDoc = New Microsoft.Office.Interop.Word.Application().Documents.Add()
        oDoc.Fields.Add(oDoc.Content, Microsoft.Office.Interop.Word.WdFieldType.wdFieldMergeField, sLong)
        Dim oTalveRex As New TalveRexument() With {.WordDocument = oDoc, .MergeFilePath = WriteMergeFile(sLong & vbCrLf & "Smith" & vbCrLf), .CodeUnique = Guid.NewGuid().ToString("N")}
        Dim FieldNames = Function() oDoc.Fields.Cast(Of Object)().Select(Function(f) f.Code.Text.Trim()).ToArray()

        Assert.Equal(LEAPFunctionResult.Success, OfficeApplications.Word.WordWordXPFieldInconsistency.Analyse38FieldLength(oTalveRex))
        Assert.Equal({"MERGEFIELD CLIENTfull_legal_name_of_the_first_party"}, FieldNames())
        Assert.Equal(LEAPFunctionResult.Success, OfficeApplications.Word.WordWordXPFieldInconsistency.RunNameChangeInReverse(oTalveRex))
        Assert.Equal({"MERGEFIELD " & sLong}, FieldNames())
    End Sub

    <Fact>
    Public Sub APrinterFailureOnTheMergeDocumentNamesTheDocument()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        Dim oWord As New Microsoft.Office.Interop.Word.Application()
        OfficeApplications.Word.Word.WordApplication = oWord
        Dim oTalveRex As New TalveRexument() With {.WordDocument = oWord.Documents.Add(), .MergeFilePath = WriteMergeFile("Name" & vbCrLf & "Smith" & vbCrLf)}
        ' The default printer is offline: Word fails the print with its error 5142.
        AddHandler oWord.DocumentBeforePrint, Sub(oDoc As Microsoft.Office.Interop.Word.Document, ByRef bCancel As Boolean)
                                                  Throw New Runtime.InteropServices.COMException("The printer is offline.", &H800A1416)
                                              End Sub
        ' The user reads and closes the message box.
        Dim oShown As New List(Of String)
        Dim oUser = AnswerModalBoxes(Sub(oBox)
                                         oShown.Add(MessageOf(oBox))
                                         oBox.Close()
                                     End Sub)
        Try
            OfficeApplications.Word.WordFunctionalityMessages.SendMailMergeToPrinter1(oTalveRex)
        Finally
            oUser.Stop()
        End Try
        Assert.Equal({$"The document {oTalveRex.WordDocument.Name} has failed to print"}, oShown.Select(Function(m) m.Split({vbCrLf}, StringSplitOptions.None)(0)).ToArray())
    End Sub

End Class
