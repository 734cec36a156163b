' Attaches matter documents to Outlook mail, appointment and task items, and converts an item's
' rich-text body into self-contained HTML. The Save*Attachments entry points first pass
' CanSaveAttachments. SaveAttachments then takes one of three paths: fetch the records through
' FileRequest and attach the files to the item (AddPlainAttachments, optionally through
' RenameFilesAndAttach); turn each non-PDF record into a PDF uploaded to the server (CreatePDF);
' or return the selected records unchanged. Display names are built in the same order as the
' attachment records and paired with returned files by index. GetHTMLBody converts RTFBody with
' RtfPipe, tidies the result with HtmlAgilityPack and replaces embedded-image references with
' base64 data URIs. SaveAttachments, AddPlainAttachments and RenameFilesAndAttach log and display
' their own errors instead of rethrowing them.
Imports System.Xml.Linq
Imports ElriZa.Content.Contracts
Imports ElriZa.Content
Imports ElriZa.Core
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Public Module InsertAttachment
    ''' <summary>
    ''' Shared by every method in the module, so each error is logged under the "InsertAttachment"
    ''' name.
    ''' </summary>
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("InsertAttachment")

    ''' <summary>
    ''' The link view type is copied onto the wrapper before saving. When the checks fail, an empty
    ''' list is returned instead of Nothing, so callers can always enumerate the result.
    ''' </summary>
    Public Function SaveEmailAttachments(ByRef pelvaVik As PelvaVik, ByVal attachmentData As AttachmentData) As List(Of XElement)
        If CanSaveAttachments(attachmentData) Then
            pelvaVik.ObvolioLinkViewType = attachmentData.AttachmentDocumentOutput.SelectedObvoLioDocumentAccessType
            Return SaveAttachments(pelvaVik.MailItem, attachmentData)
        Else
            Return New List(Of XElement)
        End If
    End Function

    ''' <summary>
    ''' Works like SaveEmailAttachments but uses the appointment's item and sets its link view type.
    ''' </summary>
    Public Function SaveAppointmentAttachments(appointment As AppointmentBase, attachmentData As AttachmentData) As List(Of XElement)
        If CanSaveAttachments(attachmentData) Then
            appointment.ObvolioLinkViewType = attachmentData.AttachmentDocumentOutput.SelectedObvoLioDocumentAccessType
            Return SaveAttachments(appointment.AppointmentItem, attachmentData)
        Else
            Return New List(Of XElement)
        End If
    End Function

    ''' <summary>
    ''' Unlike the email and appointment variants, this sets no link view type. It only checks the
    ''' data and saves against the task's item.
    ''' </summary>
    Public Function SaveTaskAttachments(ByRef task As TaskBase, attachmentData As AttachmentData) As List(Of XElement)
        If CanSaveAttachments(attachmentData) Then
            Return SaveAttachments(task.TaskItem, attachmentData)
        Else
            Return New List(Of XElement)
        End If
    End Function

    ''' <summary>
    ''' Shows a message box and returns False on the first failed check. The matter check comes
    ''' first. The doc-list file check only applies when the document list comes from the file
    ''' system.
    ''' </summary>
    Private Function CanSaveAttachments(attachmentData As AttachmentData) As Boolean
        If Not attachmentData.IsMatterBased Then
            MsgBox($"This email isn't associated with a {My.AutomationSettings.ApplicationName} Matter.", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Return False
        End If

        If My.AutomationSettings.DocListSource = ElvoBexDocListSource.FileSystem Then
            If Not My.FilePaths.DocListXML(attachmentData.MatterGUID.ToString).Exists Then
                MsgBox("The insert file source is set to 'Local'. " & $"{String.Format(My.Resources.ExceptionMessageNotSubscribedToMatter, My.Matters.MatterInformation.GetMatterFileNumber(attachmentData.MatterGUID), My.AutomationSettings.ApplicationName)}", MsgBoxStyle.Information, My.AutomationSettings.ApplicationName)
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the records that represent the saved attachments. If an exception occurs, the list
    ''' holds whatever was collected before the failure, which is empty when nothing was added yet.
    ''' The Finally block reactivates the inspector on every path.
    ''' </summary>
    Private Function SaveAttachments(outlookItem As Object, attachmentData As AttachmentData) As List(Of XElement)
        Dim attachments As New List(Of XElement)
        Dim deletor As New Deletetor
        Try
            ' On the plain path, the input records are returned as they are, even if
            ' AddPlainAttachments failed, because that method handles its own errors and does not
            ' report them back.
            If attachmentData.AttachmentDocumentOutput.UsePlainAttachments Then
                AddPlainAttachments(outlookItem, attachmentData)
                attachments = attachmentData.AttachmentDocumentOutput.Attachments
                Try
                    ' Analytics failures are logged and swallowed so that they never affect the
                    ' attachments already added.
                    SendEventUsingSourceToGoogle("Outlook_AttachmentShare", attachmentData.Source)
                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                End Try
            Else
                ' Records whose Type is "pdf" (any case) pass straight through. Any other record,
                ' including one with no Type element, is converted. A conversion that yields
                ' Nothing is dropped from the result. An upload failure in CreatePDF throws and
                ' stops the loop, so later records are not processed.
                If attachmentData.AttachmentDocumentOutput.IsConvertToPDF AndAlso attachmentData.AttachmentDocumentOutput.Attachments IsNot Nothing Then
                    For Each attachment In attachmentData.AttachmentDocumentOutput.Attachments
                        If String.Compare(attachment.Element("Type")?.Value, "pdf", True) <> 0 Then
                            'Create combined PDF
                            Dim pdfAttachment As XElement = CreatePDF(My.AutomationSettings.FirmGUID, attachmentData.MatterGUID, New List(Of XElement)({attachment}), attachment.Element("Name").Value, attachmentData.AttachmentDocumentOutput.AddSecurity)
                            If pdfAttachment IsNot Nothing Then attachments.Add(pdfAttachment)
                        Else
                            attachments.Add(attachment)
                        End If
                    Next
                Else
                    ' Without PDF conversion, the caller's list is returned as the same reference,
                    ' and it may be Nothing.
                    attachments = attachmentData.AttachmentDocumentOutput.Attachments
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to save attachments")
        Finally
            'Activate the inspector window so that parent set foreground fails if the window is not active.
            outlookItem.Application.ActiveInspector()?.Activate()
        End Try
        deletor.Start()

        Return attachments
    End Function

    Public Sub AddPlainAttachments(outlookItem As Object, attachmentData As AttachmentData)
        ' Every BrilaTroException raised in this method starts with this text. The general catch
        ' uses it as the message for unexpected errors.
        Dim errMsg As String = $"{[Public].PublicInformation.ApplicationName} could not create attachments."
        Dim oRequestFiles As FileRequest = Nothing
        Dim deletor As New Deletetor
        Try
            Tools.StatusForm.StatusFormAddMessage("Preparing attachments. Please Wait ...")
            ' FileRequest is created inside the Try so that a failure here still reaches the error
            ' display. It is disposed after the Finally block once it exists.
            oRequestFiles = New FileRequest(attachmentData.MatterGUID)
            If oRequestFiles.MatterID Is Nothing Then
                Throw New BrilaTroException($"{errMsg}{Environment.NewLine}Matter ID is nothing or invalid.")
            End If

            Dim attachments As List(Of XElement) = attachmentData.AttachmentDocumentOutput.Attachments
            ' A Nothing or empty attachment list does nothing and raises no error.
            If Not attachments Is Nothing AndAlso attachments.Count > 0 Then

                ' The names come out in the same order as the attachment records. Later code
                ' relies on that order matching ReturnedFiles position by position.
                Dim displayNameList As List(Of String) = GetDisplayNameListFromShareCorrespondence(attachments)

                ' GetDisplayNameListFromShareCorrespondence returns an empty list when it fails
                ' internally, so an empty result is treated as a failure here.
                If Not displayNameList.Any() Then
                    Throw New BrilaTroException("Failed to add attachments to email", New Exception("GetDisplayNameList returned empty list"))
                End If

                Dim outputFormat As FileRequest.FileRequestFormat = FileRequest.FileRequestFormat.Original
                If attachmentData.AttachmentDocumentOutput.IsConvertToPDF Then outputFormat = FileRequest.FileRequestFormat.PDF
                oRequestFiles.OutputFormat = outputFormat
                oRequestFiles.AddSecurity = attachmentData.AttachmentDocumentOutput.AddSecurity
                ' Each record is requested as a separate file, never combined. This keeps the
                ' one-to-one link between returned files and display names.
                oRequestFiles.CombinedPDF = False
                oRequestFiles.CombinePDFName = String.Empty
                For Each oAttachmentElement As XElement In attachmentData.AttachmentDocumentOutput.Attachments
                    ' The RecordId is looked up with an empty namespace. If the element is
                    ' missing, FirstOrDefault adds Nothing to the input records.
                    oRequestFiles.InputRecords.Add(oAttachmentElement.Elements(XName.Get("RecordId", "")).FirstOrDefault)
                Next
                ' The output directory is registered with the deletor before any files are
                ' fetched. Start is called only after the Finally block, once attaching is
                ' finished.
                deletor.AddDirectory(oRequestFiles.OutputDirectory.FullName)
                ' A True result from GetFiles is treated as failure here. The message depends on
                ' whether local resources were in use.
                If oRequestFiles.GetFiles(True, False) Then
                    If oRequestFiles.UseLocalResources Then
                        Throw New BrilaTroException($"{errMsg}{Environment.NewLine}The selected attachments were not available as local resources.")
                    Else
                        Throw New BrilaTroException($"{errMsg}{Environment.NewLine}Unable to get selected attachments.")
                    End If
                Else
                    ' Converted files are renamed on disk to their display names first.
                    ' Original-format files keep their file names and get the display name through
                    ' the attachment call instead.
                    If outputFormat <> FileRequest.FileRequestFormat.Original Then
                        RenameFilesAndAttach(outlookItem, oRequestFiles, displayNameList)
                    Else
                        Dim oAttachments As Microsoft.Office.Interop.Outlook.Attachments = outlookItem.Attachments
                        ' The position is computed once, one past the end of the RTF body bytes,
                        ' and reused for every file in the loop.
                        Dim iPosition As Integer = CInt(outlookItem.RTFBody.Length) + 1
                        Dim index As Integer = 0
                        For Each sFilename As String In oRequestFiles.ReturnedFiles
                            ' The nth returned file takes the nth display name. This assumes the
                            ' request returns files in input-record order.
                            Dim displayName = displayNameList(index)
                            AddAttachments(oAttachments, sFilename, iPosition, displayName)
                            index = index + 1
                        Next
                    End If
                End If
            End If
        Catch expectedEx As BrilaTroException
            ' Expected failures show only their own message. Any other exception is shown with
            ' errMsg as its context.
            _logger.Error(expectedEx, Nothing)
            ErrorHandlerUtils.ShowExpectedError(expectedEx, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, errMsg)
        Finally
            Tools.StatusForm.StatusFormRemoveLastMessage()
            'Activate the inspector window so that parent set foreground fails if the window is not active.
            outlookItem.Application.ActiveInspector()?.Activate()
        End Try
        deletor.Start()

        ' Disposal happens after the Finally block, so the request object is released even when
        ' attaching failed.
        If Not IsNothing(oRequestFiles) Then
            oRequestFiles.Dispose()
            oRequestFiles = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each returned file is renamed in its output directory to its display name and then attached.
    ''' A single catch wraps the whole loop, so the first failure skips the remaining files.
    ''' </summary>
    Public Sub RenameFilesAndAttach(outlookItem As Object, oRequestFiles As FileRequest, displayNameList As List(Of String))
        Try
            For index As Integer = 0 To oRequestFiles.ReturnedFiles.Count - 1
                Dim fInfo As IO.FileInfo = New IO.FileInfo(oRequestFiles.ReturnedFiles(index))
                Dim fName As String = displayNameList(index)
                ' The check is case-sensitive, and Replace removes every occurrence of the
                ' extension text. For example, "report.pdf" with ".pdf" becomes "report", and the
                ' extension is added back below.
                If displayNameList(index).Contains(fInfo.Extension) Then
                    fName = displayNameList(index).Replace(fInfo.Extension, String.Empty)
                End If

                Tools.FileSystem.FileSystem.HandleLongNames(oRequestFiles.OutputDirectory.FullName, fName, fInfo.Extension, 255)   'to respect max file name length of 255
                Dim newName As String
                newName = CombinePath(oRequestFiles.OutputDirectory.FullName, fName & fInfo.Extension)
                ' Move is skipped when the name already matches, ignoring case. Otherwise any
                ' existing file with the target name is deleted first, so the move cannot collide
                ' with it.
                If Not fInfo.FullName.Equals(newName, StringComparison.InvariantCultureIgnoreCase) Then
                    If IO.File.Exists(newName) Then IO.File.Delete(newName)
                    IO.File.Move(fInfo.FullName, newName)
                End If

                ' The file name includes the extension because it is also the attachment's display
                ' name.
                InsertAttachment.AddAttachments(outlookItem.Attachments, newName, CInt(outlookItem.RTFBody.Length) + 1, fName + fInfo.Extension)
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds one name per record, in record order. A missing Name element gives an empty name.
    ''' Invalid file-name characters become "_". Repeats get numeric suffixes. On any exception, the
    ''' whole list is replaced by an empty list rather than a partial one.
    ''' </summary>
    Public Function GetDisplayNameListFromShareCorrespondence(oAttachments As List(Of XElement)) As List(Of String)
        Dim displayNameList As List(Of String) = New List(Of String)

        Try
            For index As Integer = 0 To oAttachments.Count - 1
                Dim oAttachmentElement = oAttachments(index)
                Dim displayName As String = String.Empty
                If Not oAttachmentElement.Element("Name") Is Nothing Then
                    displayName = oAttachmentElement.Element("Name").Value
                End If
                displayName = Tools.FileSystem.FileSystem.RemoveInvalidCharsFromFilename(displayName, "_"c)
                displayName = AddDisplayNameSuffixForDuplicates(displayNameList, displayName)
                displayNameList.Add(displayName)
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            displayNameList = Enumerable.Empty(Of String).ToList
        End Try

        Return displayNameList
    End Function

    ''' <summary>
    ''' Appends "_n" until the name is unique in the list. For example, with ["Letter"] the name
    ''' "Letter" becomes "Letter_1". With ["Letter", "Letter_1"], the first try "Letter_1" is taken.
    ''' Its "_" sits at index 6, which equals the original length, so the suffix is stripped and
    ''' "Letter_2" is returned.
    ''' </summary>
    Public Function AddDisplayNameSuffixForDuplicates(displayNameList As List(Of String), displayName As String) As String
        Dim suffix As Integer = 1
        Dim oldDisplayName As String = displayName
        While displayNameList.Contains(displayName)
            Dim index As Integer = displayName.LastIndexOf("_", StringComparison.InvariantCultureIgnoreCase)
            ' Only a suffix added by this loop is stripped. An underscore that was already part of
            ' the name sits before the original length, so "x_y" becomes "x_y_1" rather than
            ' losing text.
            If index <> -1 AndAlso index = oldDisplayName.Length Then
                displayName = displayName.Substring(0, index)
            End If
            displayName = displayName & "_" & CStr(suffix)
            suffix = suffix + 1
        End While

        Return displayName
    End Function

    ''' <summary>
    ''' Returns Nothing when no temporary PDF path is produced. A failed upload throws instead,
    ''' which SaveAttachments catches.
    ''' </summary>
    Private Function CreatePDF(firmGuid As Guid, matterGuid As Guid, ByRef attachments As List(Of XElement), ByRef docName As String, addSecurity As Boolean) As XElement
        Dim tempPath As String = ObvoLio.Share.ObvoLio.CreateCombinedPDF(addSecurity, docName, matterGuid, attachments)
        If Not String.IsNullOrEmpty(tempPath) Then
            Dim uploadResponse As ObvoLio.Share.ObvoLio.DocsApiUploadResponse = ObvoLio.Share.ObvoLio.SaveDocumentToServer(docName, tempPath, firmGuid.ToString, matterGuid.ToString, My.UserInformation.UserGUID.ToString)
            If IsNothing(uploadResponse) Then
                Throw New BrilaTroException("Unable to upload combined PDF to Docs API.")
            End If

            ' The new record uses the same element names as the document records it replaces, so
            ' it can sit in the same list. RecordId, MatterId, Type and ModifiedBy come from the
            ' upload response.
            Return <Document>
                       <RecordId><%= uploadResponse.RecordId %></RecordId>
                       <MatterId><%= uploadResponse.MatterId %></MatterId>
                       <DeleteCode><%= 0 %></DeleteCode>
                       <Name><%= docName %></Name>
                       <ToFrom><%= String.Empty %></ToFrom>
                       <Type><%= uploadResponse.Extension %></Type>
                       <TransferMode><%= String.Empty %></TransferMode>
                       <Created><%= DateTime.Now %></Created>
                       <StaffInitials><%= String.Empty %></StaffInitials>
                       <ModifiedBy><%= uploadResponse.UserId %></ModifiedBy>
                       <BaseVersion><%= 0 %></BaseVersion>
                       <DocumentTypeId><%= String.Empty %></DocumentTypeId>
                   </Document>
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Attempt to create an html string that can be fully reconstructed from the item's rich text body.
    ''' </summary>
    ''' <param name="outlookItem">Possibilities are Outlook.Mail, Outlook.Task, Outlook.Appointment, Outlook.MeetingItem.</param>
    Public Function GetHTMLBody(outlookItem As Object) As String
        ' 1. Get rtf string.
        Dim htmlString = RtfPipe.Rtf.ToHtml(System.Text.Encoding.Default.GetString(outlookItem.RTFBody))

        ' 2. Remove html comments.
        htmlString = System.Text.RegularExpressions.Regex.Replace(htmlString, "<!--.*?-->", String.Empty, System.Text.RegularExpressions.RegexOptions.Singleline)

        ' 3. If no <body> or </body> tags, add to the string.
        If Not System.Text.RegularExpressions.Regex.IsMatch(htmlString, "<body\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            ' The regex accepts any "<body" tag, whatever its case. Only when there is none is the
            ' content wrapped, so the parser always sees a body element.
            htmlString = "<Body>" & htmlString & "</Body>"
        End If

        ' 4. Load html into HtmlAgilityPack.
        Dim htmlDoc As New HtmlAgilityPack.HtmlDocument With {.OptionFixNestedTags = True, .OptionAutoCloseOnEnd = True}
        htmlDoc.LoadHtml(htmlString)

        ' 5. Manually insert <style>
        Dim sCSS As String = ".MsoNormal {margin: 0; padding: 0;}"
        ' If the document already has a head style element, the CSS is appended to it. Otherwise a
        ' new style element is added at the end of the document root, not inside head.
        Dim stylenode = htmlDoc.DocumentNode.SelectSingleNode("//head/style")
        Dim textnode As HtmlAgilityPack.HtmlTextNode = htmlDoc.CreateTextNode(sCSS)
        Dim isNewStyleNode As Boolean = stylenode Is Nothing

        If stylenode Is Nothing Then
            stylenode = htmlDoc.CreateElement("style")
        End If
        stylenode.AppendChild(textnode)
        If isNewStyleNode Then htmlDoc.DocumentNode.AppendChild(stylenode)

        ' 6. Manually insert images.
        Dim attachments As Microsoft.Office.Interop.Outlook.Attachments = outlookItem.Attachments
        ' An item without an EntryID has every attachment's data read, regardless of content ID or
        ' flags.
        If attachments IsNot Nothing AndAlso attachments.Count > 0 Then InsertEmbeddedImagesToHTML(htmlDoc, attachments, Not HasEntryId(outlookItem))

        Return htmlDoc.DocumentNode.OuterHtml

    End Function

    ''' <summary>
    ''' Replaces cid: image sources with base64 data URIs. When the HTML has no img elements at all,
    ''' it falls back to replacing data-index spans instead.
    ''' </summary>
    Private Sub InsertEmbeddedImagesToHTML(htmlDoc As HtmlAgilityPack.HtmlDocument, attachments As Microsoft.Office.Interop.Outlook.Attachments, downloadAllEmbeddedAttachments As Boolean)
        Dim embeddedDict As Dictionary(Of String, String) = GetEmbeddedAttachmentData(attachments, downloadAllEmbeddedAttachments)

        If embeddedDict.Count > 0 Then
            Dim imageNodes = htmlDoc.DocumentNode.SelectNodes("//img")

            If imageNodes Is Nothing Then
                InsertEmbeddedImagesUsingDataIndexHTML(htmlDoc, attachments, embeddedDict)
            Else
                For Each imgNode In imageNodes
                    Dim srcAtt As HtmlAgilityPack.HtmlAttribute = imgNode.Attributes.Item("src")
                    ' The prefix check is case-sensitive. Only sources whose content ID is in the
                    ' dictionary are changed, and every replacement is labelled image/png.
                    If Not srcAtt.Value.StartsWith("cid:") Then Continue For 'not an embedded image
                    Dim contentID As String = srcAtt.Value.Replace("cid:", "")

                    Dim base64String As String = String.Empty
                    If embeddedDict.TryGetValue(contentID, base64String) Then
                        srcAtt.Value = $"data:image/png;base64,{base64String}"
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a map from content ID to base64 data. Each attachment is read in turn, and a failure
    ''' on one is logged and shown without stopping the loop. When the same key appears twice, the
    ''' first one is kept.
    ''' </summary>
    Private Function GetEmbeddedAttachmentData(attachments As Microsoft.Office.Interop.Outlook.Attachments, downloadAllEmbeddedAttachments As Boolean) As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        Dim PR_ATTACH_CONTENT_ID As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001E"
        Dim PR_ATTACH_FLAGS As String = "http://schemas.microsoft.com/mapi/proptag/0x37140003"
        Dim PR_ATTACH_DATA_BIN As String = "http://schemas.microsoft.com/mapi/proptag/0x37010102"

        Dim dataIndex As Integer = 0
        For Each att As Microsoft.Office.Interop.Outlook.Attachment In attachments
            Try
                'To handle properties not working in Outlook 2016 with CDO library
                With att
                    Dim contentID As String = TryCast(.PropertyAccessor.GetProperty(PR_ATTACH_CONTENT_ID), String)
                    Dim flagValue As Integer = CInt(.PropertyAccessor.GetProperty(PR_ATTACH_FLAGS))

                    ' An attachment is read when its content ID is blank, when its PR_ATTACH_FLAGS
                    ' value is not 4, or when the caller asks for everything. Because Or does not
                    ' short-circuit, both properties are always fetched.
                    If String.IsNullOrWhiteSpace(contentID) Or flagValue <> 4 Or downloadAllEmbeddedAttachments Then  ' embedded image
                        Dim attachmentData As Byte()
                        Try
                            ' Three sources are tried in order: the binary property, a copy saved
                            ' to disk, and the RDO object. Only the last one changes the key.
                            attachmentData = DirectCast(.PropertyAccessor.GetProperty(PR_ATTACH_DATA_BIN), Byte())
                        Catch exCN As Exception
                            _logger.Error(exCN, Nothing)
                            Try
                                attachmentData = GetAtachmentDataFromAttachmentFile(att)
                            Catch ex2 As Exception
                                _logger.Error(ex2, Nothing)
                                ' The synthetic key counts only attachments that reach this last
                                ' fallback, starting at 0. It matches the "data-index" spans that
                                ' InsertEmbeddedImagesUsingDataIndexHTML looks for.
                                contentID = $"data-index-{dataIndex}"
                                attachmentData = GetAtachmentDataFromRDO(att, contentID)
                                dataIndex = dataIndex + 1
                            End Try
                        End Try

                        Dim base64String As String = System.Convert.ToBase64String(attachmentData)

                        If Not retval.ContainsKey(contentID) Then retval.Add(contentID, base64String)
                    End If
                End With
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
        Next

        Return retval
    End Function

    Private Function GetAtachmentDataFromAttachmentFile(att As Microsoft.Office.Interop.Outlook.Attachment) As Byte()
        ' The file is saved under the attachment's own file name in a folder from
        ' DetermineUniqueFolderIndex, read back, and then deleted.
        Dim filePath As String = IO.Path.Combine(My.DirectoryPaths.DetermineUniqueFolderIndex(My.DirectoryPaths.EmailProfile).FullName, att.FileName)
        att.SaveAsFile(filePath)
        Dim returndata As Byte() = IO.File.ReadAllBytes(filePath)
        IO.File.Delete(filePath)
        Return returndata
    End Function

    Private Function GetAtachmentDataFromRDO(att As Microsoft.Office.Interop.Outlook.Attachment, contentId As String) As Byte()
        Dim rdoMessage = OfficeApplications.Outlook.Outlook.RDOSession.GetRDOObjectFromOutlookObject(att)
        ' Works like the file fallback, but uses the synthetic content ID as the file name.
        Dim filePath As String = IO.Path.Combine(My.DirectoryPaths.DetermineUniqueFolderIndex(My.DirectoryPaths.EmailProfile).FullName, contentId)
        rdoMessage.SaveAsFile(filePath)
        Dim returnData As Byte() = IO.File.ReadAllBytes(filePath)
        IO.File.Delete(filePath)
        Return returnData
    End Function

    ''' <summary>
    ''' A span with data-index "0" is looked up as "data-index-0". If found, it is replaced by an
    ''' img whose id is that key and whose source is the data URI. Spans without the attribute or
    ''' without a match are left alone.
    ''' </summary>
    Private Sub InsertEmbeddedImagesUsingDataIndexHTML(htmlDoc As HtmlAgilityPack.HtmlDocument, attachments As Microsoft.Office.Interop.Outlook.Attachments, embeddedDict As Dictionary(Of String, String))
        Dim nodeCollection = htmlDoc.DocumentNode.SelectNodes("//span")
        If nodeCollection Is Nothing Then Return
        For Each docNode In nodeCollection
            Dim dataIndexAtt As HtmlAgilityPack.HtmlAttribute = docNode.Attributes.Item("data-index")

            If dataIndexAtt IsNot Nothing Then
                Dim base64String As String = String.Empty
                Dim contentId As String = $"data-index-{dataIndexAtt.Value}"
                If embeddedDict.TryGetValue(contentId, base64String) Then
                    Dim imageN As HtmlAgilityPack.HtmlNode = HtmlAgilityPack.HtmlNode.CreateNode("<img />")
                    imageN.Id = contentId
                    imageN.Attributes.Add("src", $"data:image/png;base64,{base64String}")
                    docNode.ParentNode.ReplaceChild(imageN, docNode)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' An item whose EntryID is empty or cannot be read counts as having none.
    ''' </summary>
    Private Function HasEntryId(outlookItem As Object) As Boolean
        Try
            ' Any failure reading EntryID is logged at debug level, and False is returned.
            Dim id As String = CStr(outlookItem.EntryID)
            Return Not String.IsNullOrEmpty(id)
        Catch ex As Exception
            _logger.Debug(ex, "outlookItem has no EntryId")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Only the second, fully parameterised add decides success. If it produced no attachment,
    ''' ApplicationException is thrown to the caller's error handling.
    ''' </summary>
    Private Sub AddAttachments(ByRef oAttachments As Microsoft.Office.Interop.Outlook.Attachments, source As String, position As Integer, displayName As String)
        Dim att As Microsoft.Office.Interop.Outlook.Attachment = Nothing
        Try
            att = oAttachments.Add(source)
        Catch ex As Exception
            _logger.AddMethodName("AddAttachments").Error(ex, "Failed to add attachment with only source parameter")
        End Try

        Dim oAttachment As Microsoft.Office.Interop.Outlook.Attachment = Nothing
        Try
            ' The attachment is added a second time with a position and display name. The
            ' source-only copy is deleted whether or not this add succeeds.
            oAttachment = oAttachments.Add(source, Microsoft.Office.Interop.Outlook.OlAttachmentType.olByValue, position, displayName)
            If att IsNot Nothing Then
                att.Delete()
            End If
        Catch ex As Exception
            _logger.AddMethodName("AddAttachments").Error(ex, "Failed to add attachment with all parameters")
            ' The copy is only deleted here if the second add never returned an attachment. This
            ' avoids a second delete attempt when the add succeeded but the earlier delete threw.
            If att IsNot Nothing AndAlso oAttachment Is Nothing Then
                att.Delete()
            End If
        End Try

        If (oAttachment Is Nothing) Then
            Throw New ApplicationException("Failed to add attachment")
        End If
    End Sub

End Module
