Imports System.IO
Imports System.Xml.Linq
Imports Xunit

Public Class LOAUtilityTests
    Implements IDisposable

    Private ReadOnly _desktop As New DesktopInstall()

    Public Sub Dispose() Implements IDisposable.Dispose
        _desktop.Dispose()
    End Sub

    ''' <summary>A letter with two merge fields (the Word stand-in's file format) and the desktop program's merge file for it.</summary>
    Private Function Letter() As XElement()
        Dim sLetter = Path.Combine(_desktop.Work, "Letter.doc")
        File.WriteAllText(sLetter, "<document><text>Dear Client Name,&#13;Your matter Matter Number.&#13;</text>" &
                                   "<field start=""5"" end=""16"" locked=""false""> MERGEFIELD ClientName </field>" &
                                   "<field start=""30"" end=""43"" locked=""false""> MERGEFIELD MatterNumber </field></document>")
        File.WriteAllText(Path.Combine(_desktop.Work, "Letter.txt"), "ClientName" & vbTab & "MatterNumber" & vbCrLf & "Jane Smith" & vbTab & "M-42" & vbCrLf)
        Return {<Document_Path><%= sLetter %></Document_Path>, <Merge_File_Path><%= Path.Combine(_desktop.Work, "Letter.txt") %></Merge_File_Path>}
    End Function

    Private Function FrontEndResponse(sName As String) As XElement
        Return XElement.Load(Path.Combine(_desktop.CDEUser, "LEAP2Office", "Response", sName & ".xml"))
    End Function

    <Fact>
    Public Sub RequestFile_WithAnUnknownAction_IsRunAndRemovedWithoutAResponse()
        DesktopInstall.Save(Path.Combine(_desktop.Work, "Unknown.xml"), <LEAP_Data><Action>Make_Coffee</Action></LEAP_Data>)
        DesktopInstall.Save(Path.Combine(_desktop.Work, "Notes.txt"), <LEAP_Data><Action>Make_Coffee</Action></LEAP_Data>)

        _desktop.Run("Unknown.xml Notes.txt")

        Assert.False(File.Exists(Path.Combine(_desktop.Work, "Unknown.xml")))
        Assert.False(File.Exists(Path.Combine(_desktop.Work, "Response_Unknown.xml")))
        Assert.True(File.Exists(Path.Combine(_desktop.Work, "Notes.txt")))
    End Sub

    <Fact>
    Public Sub ConvertFieldsToText_SavesAMergedCopyWithoutFields()
        DesktopInstall.Save(Path.Combine(_desktop.Work, "Convert.xml"), <LEAP_Data><Action>Convert_Fields_To_Text</Action><%= Letter() %></LEAP_Data>)

        _desktop.Run("Convert.xml")

        Dim oResponse = FrontEndResponse("Convert")
        Assert.Equal("0", oResponse.<Result>.Value)
        Dim oCopy = XElement.Load(oResponse.<Document_Path>.Value)
        Assert.Contains("Dear Jane Smith,", oCopy.<text>.Value)
        Assert.Contains("Your matter M-42.", oCopy.<text>.Value)
        Assert.Empty(oCopy.<field>)
        Assert.False(File.Exists(Path.Combine(_desktop.Work, "Convert.xml")))
    End Sub

    <Fact>
    Public Sub PdfDocuments_MakesAPdfOfEachItem()
        DesktopInstall.Save(Path.Combine(_desktop.Work, "Pdf.xml"),
            <LEAP_Data><Action>PDF_Documents</Action><ShowProgress>false</ShowProgress><Items><Item Name="Letter"><%= Letter()(0).Value %></Item></Items></LEAP_Data>)

        _desktop.Run("Pdf.xml")

        Dim oResponse = XElement.Load(Path.Combine(_desktop.Work, "Response_Pdf.xml"))
        Assert.Equal("0", oResponse.<Result>.Value)
        Assert.Equal("Letter", oResponse.<Items>.<Item>.@Name)
        Dim sPdf = File.ReadAllText(oResponse.<Items>.<Item>.Value.Replace("\", "/"))
        Assert.StartsWith("%PDF", sPdf)
        Assert.Contains("(Dear Client Name,) Tj", sPdf)
    End Sub

    <Fact>
    Public Sub PdfMultipleDocuments_CombinesTheItemsIntoOneProtectedPdf()
        Dim sNotes = Path.Combine(_desktop.Work, "Notes.doc")
        DesktopInstall.Save(sNotes, <document><text>File note</text></document>)
        DesktopInstall.Save(Path.Combine(_desktop.Work, "Pdfs.xml"),
            <LEAP_Data><Action>PDF_Multiple_Documents</Action><ShowProgress>false</ShowProgress><Combine>true</Combine><CombinedName>Bundle</CombinedName>
                <Secure>true</Secure><SecurePassword>s3cret</SecurePassword>
                <Items><Item Name="Letter"><%= Letter()(0).Value %></Item><Item Name="Notes"><%= sNotes %></Item></Items></LEAP_Data>)

        _desktop.Run("Pdfs.xml")

        Dim oResponse = XElement.Load(Path.Combine(_desktop.Work, "Response_Pdfs.xml"))
        Assert.Equal("0", oResponse.<Result>.Value)
        Dim oItem = Assert.Single(oResponse.<Items>.<Item>)
        Assert.Equal("Bundle", oItem.@Name)
        Assert.Contains("/Encrypt", File.ReadAllText(oItem.Value.Replace("\", "/")))
    End Sub

    ''' <summary>
    ''' Outlook runs (a program of that name, all the code asks of it): the email goes to its request folder, its body the
    ''' precedent merged, merge fields from the merge file and a content-control field from the matter, which the utility
    ''' gets from the calculation engine with the sign-in token and one-time code the desktop program answers it with.
    ''' </summary>
    <Fact>
    Public Sub CreateEmailFromPrecedent_HandsOutlookTheDocumentAsTheEmailBody()
        Const sMatter As String = "7a1b2c3d-0000-4000-8000-000000000042"
        DesktopInstall.Save(Path.Combine(_desktop.Root, "local", "NordeDor", "User", DesktopInstall.InstanceGuid.ToLower(), "Data", "Matters", "MatterList.xml"),
                            <Matters><Matter guid=<%= sMatter %>><FileNumber>2026/0042</FileNumber><DeleteCode>0</DeleteCode></Matter></Matters>)
        File.WriteAllText(Path.Combine(_desktop.Work, sMatter & ".json"), "{ ""client"": { ""name"": ""Jane Smith"" } }")
        Dim oLetter = Letter()
        Dim oField = <contentControl start="53" end="64" type="1" title="Client.Name" xpath="//AlbeRel-57e7bbfc" prefixes="xmlns:ns0='http://TalveRexumentFields.com'" part="{736282A3-D731-45D7-ACA0-BF7265DA537D}"
                         tag='{"Id":"57e7bbfc","xPath":"//AlbeRel-57e7bbfc","mapping":"matter.client.name","mappingType":"JSPath","type":"AlbeRel"}'/>
        Dim oPart = <AlbeRels xmlns="http://TalveRexumentFields.com"><AlbeRel-57e7bbfc xmlns="" Id="57e7bbfc" Mapping="matter.client.name" MappingType="LEAPJsPath" Op="None" TableId="1" FieldId="F7" FileOrder="1"
                        FieldName="Name" Type="string" Format="" RawValue="Client name" IsRichText="false" IsInConditionalField="false">Client name</AlbeRel-57e7bbfc></AlbeRels>
        File.WriteAllText(oLetter(0).Value, File.ReadAllText(oLetter(0).Value).Replace("Matter Number.&#13;</text>", "Matter Number.&#13;Client: Client name&#13;</text>").Replace("</document>",
                          oField.ToString() & <customXml id="{736282A3-D731-45D7-ACA0-BF7265DA537D}"><%= oPart.ToString(SaveOptions.DisableFormatting) %></customXml>.ToString() & "</document>"))
        _desktop.StartDesktopProgram(_desktop.Work)
        Dim sOutlook = Path.Combine(_desktop.Root, "Outlook")
        File.Copy("/bin/sleep", sOutlook)
        Using oOutlook = Process.Start(sOutlook, "120")
            DesktopInstall.Save(Path.Combine(_desktop.Work, "Email.xml"), <LEAP_Data><Action>Create_Email_From_Precedent</Action><Name>Letter to client</Name><MatterId><%= sMatter %></MatterId><%= oLetter %></LEAP_Data>)

            _desktop.Run("Email.xml")

            oOutlook.Kill()
            Assert.Equal("0", FrontEndResponse("Email").<Result>.Value)
            Dim oEmail = XElement.Load(Assert.Single(Directory.GetFiles(Path.Combine(_desktop.CDEUser, "LEAP2Office", "Request"), oOutlook.Id & "_*.xml")))
            Assert.Equal("Create_Email", oEmail.<Action>.Value)
            Assert.Equal("Letter to client", oEmail.<EmailInformation>.<Subject>.Value)
            Dim sBody = File.ReadAllText(oEmail.<EmailInformation>.<PathToHTMLBody>.Value)
            Assert.Contains("<p>Dear Jane Smith,</p>", sBody)
            Assert.Contains("<p>Your matter M-42.</p>", sBody)
            Assert.Contains("<p>Client: Jane Smith</p>", sBody)
        End Using
    End Sub

    <Fact>
    Public Sub PrepareWordMailing_AnswersWithTheMailing()
        DesktopInstall.Save(Path.Combine(_desktop.Work, "Mailing.xml"),
            <LEAP_Data><Action>Prepare_Word_Mailing</Action><Mailing_GUID>9d2b7c1e-4f3a-4b5c-8d6e-7f8091a2b3c4</Mailing_GUID><%= Letter() %></LEAP_Data>)

        _desktop.Run("Mailing.xml")

        Dim oResponse = FrontEndResponse("Mailing")
        Assert.Equal("0", oResponse.<Result>.Value)
        Assert.Equal("9d2b7c1e-4f3a-4b5c-8d6e-7f8091a2b3c4", oResponse.<Mailing_GUID>.Value)
    End Sub

    ''' <summary>A request named on standard input as a shell's echo sends it, with the line's end.</summary>
    <Fact>
    Public Sub RequestNamedOnStandardInput_WithItsLineEnd_IsRun()
        DesktopInstall.Save(Path.Combine(_desktop.Work, "Piped.xml"),
            <LEAP_Data><Action>Prepare_Word_Mailing</Action><Mailing_GUID>5c0e1a2b-3d4f-4a5b-8c6d-7e8f9a0b1c2d</Mailing_GUID><%= Letter() %></LEAP_Data>)

        _desktop.Run("", "Piped.xml" & vbLf)

        Assert.Equal("0", FrontEndResponse("Piped").<Result>.Value)
    End Sub

    ''' <summary>/C asks the user to close the running Office program; with none running it answers Success at once.</summary>
    <Fact>
    Public Sub SwitchC_AnswersSuccessWithNoWordRunningAndFailureForAnUnknownProgram()
        Assert.Equal("0", _desktop.Run("/C 1")(0))
        Assert.Equal("-1", _desktop.Run("/C 9")(0))
    End Sub
End Class
