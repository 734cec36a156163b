Imports System.IO
Imports Xunit

''' <summary>A matter document: opened and updated by the desktop program's request, then worked on from the ribbon.</summary>
<Collection("word")>
Public Class MatterDocumentTests

    Private ReadOnly _word As WordAddInFixture

    Public Sub New(word As WordAddInFixture)
        _word = word
    End Sub

    <Fact>
    Public Sub OpenAndUpdateRequest_MergesTheMatterDataAndMakesTheDocumentOurs()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        Dim response = _word.OpenMatterDocument("Merged", document)
        Assert.Equal("0", response.<Result>.Value)
        Assert.StartsWith("Dear Jane Citizen," & vbCr & "Your matter 2026/0042.", document.Content.Text.Replace(vbLf, vbCr))
        Dim talveRex As BrilaTro.TalveRexument = Nothing
        Assert.Equal(BrilaTro.LEAPFunctionResult.Success, BrilaTro.OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(talveRex, False))
    End Sub

    ''' <summary>A matter document with a content-control field bound to its AlbeRels part: opened and updated, the field shows
    ''' the matter's value, which the calculation engine gives with the sign-in token the desktop program answers meanwhile.</summary>
    <Fact>
    Public Sub OpenAndUpdateRequest_ShowsTheMattersValuesInTheContentControlFields()
        Dim part = <AlbeRels xmlns="http://TalveRexumentFields.com"><AlbeRel-57e7bbfc xmlns="" Id="57e7bbfc" Mapping="matter.client.name" MappingType="LEAPJsPath" Op="None" TableId="1" FieldId="F7" FileOrder="1"
                       FieldName="Name" Type="string" Format="" RawValue="Client name" IsRichText="false" IsInConditionalField="false">Client name</AlbeRel-57e7bbfc></AlbeRels>
        LeapInstance.Save(Path.Combine(_word.Root, "Fielded.doc"), <document><text>Client: Client name&#13;</text>
                              <contentControl start="8" end="19" type="1" title="Client.Name" xpath="//AlbeRel-57e7bbfc" prefixes="xmlns:ns0='http://TalveRexumentFields.com'" part="{736282A3-D731-45D7-ACA0-BF7265DA537D}"
                                  tag='{"Id":"57e7bbfc","xPath":"//AlbeRel-57e7bbfc","mapping":"matter.client.name","mappingType":"JSPath","type":"AlbeRel"}'/>
                              <customXml id="{736282A3-D731-45D7-ACA0-BF7265DA537D}"><%= part.ToString(SaveOptions.DisableFormatting) %></customXml></document>)
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        Assert.Equal("0", _word.OpenMatterDocument("Fielded", document).<Result>.Value)
        Assert.StartsWith("Client: Jane Citizen", document.Content.Text)
    End Sub

    ''' <summary>A request named with another Word's process id (this one's with a digit more) is left for that Word: not
    ''' run, answered or removed here.</summary>
    <Fact>
    Public Sub ARequestForAnotherWord_IsLeftInTheFolder()
        Dim other = Path.Combine(_word.LEAP2Office, "Request", Process.GetCurrentProcess().Id & "0_" & Guid.NewGuid().ToString() & ".xml")
        LeapInstance.Save(other, <LEAP_Data><Action>Make_Coffee</Action></LEAP_Data>)
        Try
            Dim document As Microsoft.Office.Interop.Word.Document = Nothing
            Assert.Equal("0", _word.OpenMatterDocument("Ours", document).<Result>.Value)
            Assert.True(File.Exists(other))
            Assert.False(File.Exists(Path.Combine(_word.LEAP2Office, "Response", Path.GetFileName(other))))
        Finally
            File.Delete(other)
        End Try
    End Sub

    ''' <summary>The desktop program's update request merges the matter's new data into the open document.</summary>
    <Fact>
    Public Sub UpdateRequest_MergesTheNewDataIntoTheOpenDocument()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("Updated", document)
        Assert.Equal("0", _word.OpenMatterDocument("Updated", Nothing, action:="UPDATE_DOCUMENT", client:="John Doe").<Result>.Value)
        Assert.Contains("Dear John Doe,", document.Content.Text)
    End Sub

    ''' <summary>Toggle shows and hides the merge field codes; convert unlinks only the field the caret is in.</summary>
    <Fact>
    Public Sub ToggleAndConvertFields_WorkOnTheMergeFields()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("Fields", document)
        _word.Host.Click("RenmeNiaAdvancedFunctions_btnToggleFields")
        Assert.True(document.MailMerge.ViewMailMergeFieldCodes)
        _word.Host.Click("RenmeNiaAdvancedFunctions_btnToggleFields")
        Assert.False(document.MailMerge.ViewMailMergeFieldCodes)
        _word.Host.Click("@7")
        _word.Host.Click("RenmeNiaAdvancedFunctions_btnConvertFieldsToText")
        Assert.Contains("MatterNumber", Assert.Single(document.Fields.Cast(Of Microsoft.Office.Interop.Word.Field)).Code.Text)
        Assert.Contains("Dear Jane Citizen", document.Content.Text)
    End Sub

    ''' <summary>LEAP Spell Checker puts the merge fields' results (marked not to be proofed) in Australian English, proofed.</summary>
    <Fact>
    Public Sub LeapSpellChecker_ProofsTheFieldResultsInAustralianEnglish()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("Spelled", document)
        Dim fields = document.Fields.Cast(Of Microsoft.Office.Interop.Word.Field).ToList()
        fields.ForEach(Sub(f) f.Result.NoProofing = True)
        _word.Host.Click("RenmeNiaAdvancedFunctions_btnLeapSpellChecker")
        Assert.Equal(2, fields.Count)
        Assert.All(fields, Sub(f) Assert.Equal((Microsoft.Office.Interop.Word.WdLanguageID.wdEnglishAUS, 0), (f.Result.LanguageID, f.Result.NoProofing)))
    End Sub

    ''' <summary>Toggle Field Shading turns the shading on (off by default) and saves it in the automation settings that the
    ''' core reads.</summary>
    <Fact>
    Public Sub ToggleFieldShading_SavesTheShadingInTheCoresSettings()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("Shaded", document)
        _word.Host.Click("RenmeNiaAdvancedFunctions_btnShadeContentControls")
        Assert.Equal("True", BrilaTro.My.AutomationSettings.GetAutomationSettingsXml().<Word>.<ShadeContentControlFields>.Value)
    End Sub

    ''' <summary>Save: the document is saved and the desktop program is asked to file it on its matter.</summary>
    <Fact>
    Public Sub Save_SavesTheDocumentAndAsksTheDesktopProgramToFileIt()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("Saved", document)
        _word.Host.Click("RenmeNiaDocumentControl_btnSave")
        Dim request = Directory.GetFiles(_word.Instance.RequestsToDesktop, "DocToLeap_*.xml").
            Select(Function(f) XElement.Load(f)).Single(Function(x) x.<Name>.Value = "Saved")
        Assert.Equal("Save_Document", request.<Action>.Value)
        Assert.Equal("7a1b2c3d-0000-4000-8000-000000000042", request.<MatterId>.Value)
        Assert.Contains("Jane Citizen", File.ReadAllText(request.<Current_Path>.Value))
    End Sub

    ''' <summary>Save that Word can't carry out (its file is now a folder): the desktop program is told nothing.</summary>
    <Fact>
    Public Sub Save_ThatFailsAsksTheDesktopProgramForNothing()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("Unsaved", document)
        File.Delete(document.FullName)
        Directory.CreateDirectory(document.FullName)
        _word.Host.Click("RenmeNiaDocumentControl_btnSave")
        Assert.DoesNotContain(Directory.GetFiles(_word.Instance.RequestsToDesktop, "DocToLeap_*.xml"),
                              Function(f) XElement.Load(f).<Name>.Value = "Unsaved")
    End Sub

    ''' <summary>Save that fails after an insert pane edit (which marks pending changes): the document still counts as
    ''' changed.</summary>
    <Fact>
    Public Sub Save_ThatFailsKeepsTheInsertPanesPendingChanges()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("PendingUnsaved", document)
        Dim talveRex As BrilaTro.TalveRexument = Nothing
        BrilaTro.OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(talveRex, False)
        talveRex.RobinHavePendingChanges = True
        File.Delete(document.FullName)
        Directory.CreateDirectory(document.FullName)
        _word.Host.Click("RenmeNiaDocumentControl_btnSave")
        Assert.True(BrilaTro.OfficeApplications.Word.WordMiscellaneous.HasDocumentChanged(talveRex))
    End Sub

    ''' <summary>Email as PDF: Outlook (a program of that name runs) is asked for an email on the matter with the
    ''' document's PDF.</summary>
    <Fact>
    Public Sub EmailAsPdf_AsksOutlookForAnEmailWithThePdf()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("Emailed", document)
        Dim outlookProgram = Path.Combine(_word.Root, "Outlook")
        If Not File.Exists(outlookProgram) Then File.Copy("/bin/sleep", outlookProgram)
        Using outlook = Process.Start(outlookProgram, "120")
            _word.Host.Click("RenmeNiaAdvancedFunctions_btnEmailAsPDF")
            outlook.Kill()
            Dim email = XElement.Load(Assert.Single(Directory.GetFiles(Path.Combine(_word.LEAP2Office, "Request"), outlook.Id & "_*.xml")))
            Assert.Equal("Create_Email", email.<Action>.Value)
            Assert.Equal("2026/0042", email.<FileNumber>.Value)
            Dim item = email.<EmailInformation>.<Items>.<Item>.Single()
            Assert.Equal("Emailed", item.@Name)
            Assert.StartsWith("%PDF", File.ReadAllText(item.Value))
        End Using
    End Sub

    ''' <summary>Mail-merge navigation asks the desktop program for the next record of the document's matter.</summary>
    <Fact>
    Public Sub NextRecord_AsksTheDesktopProgramForTheNextRecord()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("Mailing", document)
        _word.Host.Click("RenmeNia_grpMailingControl_btnNextRecord")
        Assert.Contains(Directory.GetFiles(_word.Instance.RequestsToDesktop, "DocToLeap_*.xml").Select(Function(f) XElement.Load(f)),
                        Function(x) x.<Action>.Value = "Update_Next_Record" AndAlso x.<Name>.Value = "Mailing")
    End Sub

    ''' <summary>A request that fails to open its document shows the recovery button; once the document is there,
    ''' the button runs the request again and hides itself.</summary>
    <Fact>
    Public Sub FailedOpen_ShowsRecovery_AndTheButtonOpensTheDocument()
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        Assert.Equal("-1", _word.OpenMatterDocument("Late", document, documentExists:=False).<Result>.Value)
        Dim ribbon = _word.Host.Ribbon
        Assert.True(ribbon.TabHome_grpRecoverToolbar.Visible)
        _word.MakeDocument("Late.doc")
        _word.Host.Click("TabHomeRecoverToolbar_btnRecoverToolbar")
        Assert.EndsWith("Late.doc", _word.Host.Application.ActiveDocument.FullName)
        Assert.Contains("Jane Citizen", _word.Host.Application.ActiveDocument.Content.Text)
        Assert.False(ribbon.TabHome_grpRecoverToolbar.Visible)
    End Sub

    ''' <summary>Format Fields (here on a document of no matter, where it does nothing) leaves the add-in ready: the
    ''' field buttons still work on a matter document afterwards.</summary>
    <Fact>
    Public Sub FormatFields_LeavesTheOtherButtonsWorking()
        _word.Host.Open(_word.MakeDocument("memo.xml"))
        _word.Host.Click("RenmeNiaAdvancedFunctions_btnFormatFields")
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        _word.OpenMatterDocument("Formatted", document)
        _word.Host.Click("RenmeNiaAdvancedFunctions_btnToggleFields")
        Assert.True(document.MailMerge.ViewMailMergeFieldCodes)
    End Sub

End Class
