' Sends the active Word document by e-mail through Outlook as an attachment, a PDF, HTML body
' content, or a link, and holds the merge, save and export steps those paths share. EmailDocument
' first makes sure Outlook is running. It then builds an XElement request through one of the
' Prepare… helpers and writes it as an XML file into the request directory. Attachments go through
' PrepareWordDocument, which runs FixLineBreaks, OpenWordDocument, MergeWordDocument, then either
' PreparePDFDocument or PrepareWordDocumentVersion, in that order, on a temporary copy. Field
' shading and the Word view are turned off before export and put back in a Finally block, so they
' are restored on every exit path.
Option Explicit On
Imports ElriZa.Services.DI
Imports System.Text
Imports System.Guid
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Content
Imports ElriZa.Content.Interop
Imports BrilaTro.WordCustomPart
Imports BrilaTro.OfficeApplications.Word
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web
Imports ElriZa.Services.Contracts.Models

Module WordEmailDocument
    ''' <summary>
    ''' Process image name, used both to launch Outlook and to look up its process ID for the
    ''' request file name.
    ''' </summary>
    Public Const OUTLOOK_EXE As String = "Outlook.exe"
    ''' <summary>
    ''' Shared logger for every method in this module.
    ''' </summary>
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordEmailDocument")

    ''' <summary>
    ''' Sends the current document as an attachement, as content (to the body of the e-mail), or as a link.
    ''' </summary>
    ''' <param name="oTalveRex">LEAP Document</param>
    ''' <param name="oEmailMethod">Attachment, Content, or PDF</param>
    Public Sub EmailDocument(ByVal oTalveRex As TalveRexument, ByVal oEmailMethod As WordEmailTypes)
        Dim iCurrentWordView As Integer
        Dim xEmailDoc As XElement = Nothing
        Dim oSettings As AutomationWordSettings

        oSettings = WordMiscellaneous.GetWordSettings()
        Try
            EnsureOutlookIsRunning()
            'Merged DOC
            If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 Then
                If oTalveRex.DocumentNoLongerMerged() Then
                    ' This exit still runs the Finally block, which re-highlights fields when
                    ' shading is on, even though they were never unhighlighted.
                    Global_mMiscellaneous.CallMessages(38)
                    Exit Sub
                End If
            End If

            'Prepare data file
            iCurrentWordView = CInt(Word.WordApplication.ActiveWindow.View.Type)

            ' Every method except Link removes field shading first, so the exported copy carries
            ' no highlight. Any method value not listed here falls through to the PDF export.
            Select Case oEmailMethod
                Case WordEmailTypes.Attachment
                    RemoveFieldHighlighting(oTalveRex, oSettings.ShadeContentControlFields)
                    xEmailDoc = PrepareDocumentAsAttachment(oTalveRex)

                Case WordEmailTypes.Content, WordEmailTypes.Body
                    RemoveFieldHighlighting(oTalveRex, oSettings.ShadeContentControlFields)
                    xEmailDoc = PrepareDocumentAsContent(oTalveRex, oEmailMethod)

                Case WordEmailTypes.Link
                    ' EmailLink writes its own output file and leaves xEmailDoc as Nothing, so the
                    ' check below ends the Try for links.
                    EmailLink(oTalveRex)

                Case Else
                    RemoveFieldHighlighting(oTalveRex, oSettings.ShadeContentControlFields)
                    xEmailDoc = PrepareDocumentAsPDF(oTalveRex)
            End Select

            ' A Prepare… helper returns Nothing when the user cancels or an export fails. Nothing
            ' is written then, and the Finally block skips restoring the view and re-merging.
            If xEmailDoc Is Nothing Then Exit Sub

            'Save Data file to xml request
            If oEmailMethod <> WordEmailTypes.Link Then
                ' The request file is named after Outlook's process ID plus a new GUID, so two
                ' requests never share a name.
                Tools.XML.XML.SaveXML(CombinePath(My.DirectoryPaths.DirectoryPaths.LEAP2Office_Request.FullName, $"{Tools.Toolbox.GetProcessID(OUTLOOK_EXE)}_{Guid.NewGuid()}.xml"), xEmailDoc)
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            ' Shading is put back only for the paths that removed it, which is every method except
            ' Link.
            If oEmailMethod <> WordEmailTypes.Link AndAlso oSettings.ShadeContentControlFields Then
                Dim previewService As ITalveRexumentInfo
                previewService = oTalveRex.GetTalveRexumentInfo()
                ServiceLocator.Resolve(Of ElriZa.Services.IFieldHighlightService)().HighlightAllFields(previewService)
            End If

            ' The view and the merge are restored only when a request element was built.
            If xEmailDoc IsNot Nothing Then
                If Word.WordApplication.Documents.Count > 0 Then
                    'made an edit to account for the merge when the window is split.
                    If Word.WordApplication.ActiveWindow.View.SplitSpecial = Microsoft.Office.Interop.Word.WdSpecialPane.wdPaneNone Then
                        Word.WordApplication.ActiveWindow.View.Type = iCurrentWordView
                    Else
                        Word.WordApplication.ActiveWindow.ActivePane.View.Type = iCurrentWordView
                    End If
                    '--iCurrentView puts the view back to Print View or what ever it was in before the automation
                End If

                'Merge is the document, merge, mail merge not previously created.
                If oTalveRex.WordDocument.MailMerge.MainDocumentType <> Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument Then 'Document is already a mail merge document
                    ' Re-merging needs the document unprotected; protection and the field display
                    ' are restored right after.
                    oTalveRex.DocumentUnProtect()
                    Word.MergeDocument(oTalveRex)
                    oTalveRex.DocumentProtect()
                    oTalveRex.ResetFieldDisplay()
                    Word.RaiseEventShowToolbar()
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Unhighlights every field, but only when the shading setting is on; EmailDocument reverses
    ''' this in its Finally block.
    ''' </summary>
    Private Sub RemoveFieldHighlighting(oTalveRex As TalveRexument, shadeFieldsSettings As Boolean)
        If shadeFieldsSettings Then
            Dim previewService As ITalveRexumentInfo
            previewService = oTalveRex.GetTalveRexumentInfo()
            ServiceLocator.Resolve(Of ElriZa.Services.IFieldHighlightService)().UnhighlightAllFields(previewService)
        End If
    End Sub

    ''' <summary>
    ''' Saves a link copy of the document and writes an XML request listing the staff chosen in
    ''' fStaffList to the automation output file. Every early Exit Sub or Return still runs the
    ''' Finally block, which logs the result (Failure unless the save finished) and clears the
    ''' link-copy flags.
    ''' </summary>
    Private Sub EmailLink(ByRef oTalveRex As TalveRexument)
        Dim xRoot As XElement
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' Marks the link action as running; the Finally block resets it to None on every exit.
            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.EmailAsLink

            If WordMiscellaneous.ExitConditionONE(oTalveRex) Then Return

            'The document has changed since the preview.
            If WordMiscellaneous.HasDocumentChanged(oTalveRex) Then
                MsgBox(My.Resources.MessageDocumentHasChangedCantSendLink, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
                Exit Sub
            End If

            Using frmStaffList As New fStaffList
                ' A cancelled staff dialog or a failed auto-save ends here without writing any
                ' file.
                If frmStaffList.ShowDialog() <> DialogResult.OK Then Exit Sub
                If WordMiscellaneous.WordAutoSaveDocument(oTalveRex, True, False, True) <> LEAPFunctionResult.Success Then Exit Sub

                ' SavingLinkCopy stays True only while the save XML is built; the Finally block
                ' clears it.
                oTalveRex.SavingLinkCopy = True
                xRoot = GetSaveTalveRexumentXML(oTalveRex)

                'Add the selected staff.
                Dim xRoot_StaffGUID As New XElement("Staff_GUIDs")
                ' This adds an empty text node to the Staff_GUIDs element.
                xRoot_StaffGUID.Add("")

                ' The XElement copy constructor makes a separate Staff_GUIDs element that also
                ' holds that empty text. The Staff_GUID children go into this copy, and the copy
                ' is what gets attached to xRoot.
                Dim xRoot_StaffGUIDs As New XElement(xRoot_StaffGUID)

                For Each sStaffGUID As String In frmStaffList.oSelectedStaff
                    xRoot_StaffGUIDs.Add(New XElement("Staff_GUID", sStaffGUID))
                Next

                xRoot.Add(xRoot_StaffGUIDs)
            End Using

            Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.AutomationOutputFileNamePath.FullName, xRoot)
            eResult = LEAPFunctionResult.Success

        Catch ex As Exception
            ' The stopwatch is stopped here so the logged time excludes the error dialog. The
            ' IsRunning check in Finally prevents a second Stop.
            sw.Stop()
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        Finally
            If sw.IsRunning Then
                sw.Stop()
            End If
            _logger.Debug($"EmailLink: {eResult} ({sw.Elapsed})")

            oTalveRex.SavedCopyFile = Nothing
            oTalveRex.SavingLinkCopy = False
            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.None
            xRoot = Nothing
            sw = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once when Outlook is already running. Otherwise it starts Outlook and waits until
    ''' Outlook's XML file appears or its last-write time changes, which is taken as the sign that
    ''' Outlook is ready.
    ''' </summary>
    Public Sub EnsureOutlookIsRunning()
        Try
            ' GetProcessID returns -1 when no Outlook process is found; any other value means it
            ' is already running.
            If Tools.Toolbox.GetProcessID(OUTLOOK_EXE) <> -1 Then Return

            ' Date.MinValue is the baseline when the file does not exist yet, so any write after
            ' launch counts as a change.
            Dim outlookLastWriteTime As DateTime = Date.MinValue
            ' Time limit for the wait: 30 seconds after launch, checked once per second. For
            ' example, if the file's timestamp never changes, the loop throws after about 30
            ' passes.
            Dim limit = DateAdd(DateInterval.Second, 30, Now())

            If My.FilePaths.FilePaths.OutlookXML.Exists Then outlookLastWriteTime = My.FilePaths.FilePaths.OutlookXML.LastWriteTime

            Process.Start(OUTLOOK_EXE)
            ' The loop ends only when the file exists and its timestamp differs from the one
            ' recorded before launch.
            While Not My.FilePaths.FilePaths.OutlookXML.Exists OrElse My.FilePaths.FilePaths.OutlookXML.LastWriteTime = outlookLastWriteTime
                If Now > limit Then Throw New BrilaTroException("Unable to communicate with Microsoft Outlook")
                Thread.Sleep(1000)
            End While
        Catch ex As Exception
            ' Every failure, including the timeout above, reaches the caller as a
            ' BrilaTroException.
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

#Region "Private Methods"
    ''' <summary>
    ''' Saves the document under a GUID-named temporary file with the same extension, saves it back
    ''' to its original path, then opens the temporary copy as a new TalveRexument. The copy is
    ''' merged, unlinked and closed through PrepareWordDocument, and the request XML points at that
    ''' copy.
    ''' </summary>
    Private Function PrepareDocumentAsAttachment(ByVal oTalveRex As TalveRexument) As XElement
        Dim oOriginalFile As New IO.FileInfo(oTalveRex.WordDocument.FullName)
        ' The data source name is read before the merge type is cleared on the next line, and is
        ' used as the merge file for the copy.
        Dim sDataSource As String = oTalveRex.WordDocument.MailMerge.DataSource.Name
        Dim oWordDoc As TalveRexument
        Dim oTempFile As IO.FileInfo

        'Prevent the litiral vs merge prompt
        oTalveRex.WordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument

        '--Create new word document
        oTempFile = New IO.FileInfo(CombinePath(My.DirectoryPaths.DirectoryPaths.OfficeDocuments.FullName, ($"{NewGuid.ToString}{IO.Path.GetExtension(oTalveRex.WordDocument.FullName)}")))

        'Lock the fields.
        WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.LockAllFields, True)

        WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oTempFile.FullName, WordSaveFormat.None)
        ' The second SaveAs points the open document back at its original file; after the first
        ' save, Word would treat the temporary file as the current one.
        WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oOriginalFile.FullName, WordSaveFormat.None)

        'Unlock the fields.
        WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.UnlockAllFields, True)

        ' The new object carries only the path and the protection and lock settings;
        ' PrepareWordDocument opens the Word document itself.
        oWordDoc = New TalveRexument
        oWordDoc.DocumentPath = oTempFile.FullName
        oWordDoc.Source = oTalveRex.Source
        oWordDoc.LeapLockedDocument = oTalveRex.LeapLockedDocument
        oWordDoc.LEAPProtectPassword = oTalveRex.LEAPProtectPassword
        oWordDoc.LockType = oTalveRex.LockType
        oWordDoc.ProtectionType = oTalveRex.ProtectionType

        ' The arguments mean: no PDF, close the copy, no printing, no unlinking, not a mailing.
        ' Closing makes PrepareWordDocumentVersion strip merge fields, custom XML parts and
        ' content controls before saving the copy over itself.
        Call PrepareWordDocument(oWordDoc, sDataSource, oTempFile.FullName, "", True, False, False, False)
        oWordDoc = Nothing


        PrepareDocumentAsAttachment = GetEmailDocumentXML(oTalveRex, oTempFile)
    End Function

    ''' <summary>
    ''' The method allows for opening of Word files.
    ''' </summary>
    ''' <param name="oTalveRex">TalveRexument contains the document used for working with automation.</param>
    ''' <param name="sWordMergeFileNamePath">The merge XML that is currently active.</param>
    ''' <param name="oOriginalFileName">The original file name.</param>
    ''' <returns>The result of opening the document.</returns>
    Private Function OpenWordDocument(ByRef oTalveRex As TalveRexument, sWordMergeFileNamePath As String, ByRef oOriginalFileName As IO.FileInfo) As LEAPFunctionResult
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' Retries the open for up to five seconds when Word reports "Command Failed", sleeping
            ' one second between tries. Once the limit is reached, the original exception is
            ' rethrown.
            Using commandTimeOut = New TimeOut(New TimeSpan(0, 0, 5))
                Do
                    Try
                        'Use the old way of opening.

                        If IsNothing(oTalveRex.WordDocument) Then
                            Dim objNewWordDocument As Object = WordApplication.Documents.Open(oTalveRex.DocumentPath, Visible:=False)
                            ' When Documents.Open returns a document with a different full name,
                            ' the open documents are searched for one whose FullName matches the
                            ' path.
                            If (objNewWordDocument.Fullname).Equals(oTalveRex.DocumentPath) Then
                                oTalveRex.WordDocument = objNewWordDocument
                            Else
                                For Each objDocument As Object In WordApplication.Documents
                                    If (objDocument.Fullname).Equals(oTalveRex.DocumentPath) Then
                                        oTalveRex.WordDocument = objDocument
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        Exit Do
                    Catch ex As Exception
                        _logger.Error(ex, Nothing)

                        ' The message comparison ignores case. Any other error is wrapped in
                        ' BrilaTroException and ends the retry loop.
                        If UCase(ex.Message) = UCase("Command Failed") Then
                            Thread.Sleep(1000)
                            If commandTimeOut.HasTimedOut Then Throw
                            _logger.Debug("The command failed and we are going to try again.")
                        Else
                            Throw New BrilaTroException(ex.Message, ex)
                        End If
                    End Try
                Loop
            End Using

            ' The merge file path is stored even when no document was found, since
            ' MergeWordDocument reads it from here.
            oTalveRex.MergeFilePath = sWordMergeFileNamePath

            If IsNothing(oTalveRex.WordDocument) Then Return eResult
            ' The ByRef parameter hands the opened file's location back to PrepareWordDocument for
            ' later saves.
            oOriginalFileName = New IO.FileInfo(oTalveRex.WordDocument.FullName)
            eResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        OpenWordDocument = eResult
    End Function

    Private Function MergeWordDocument(oTalveRex As TalveRexument) As LEAPFunctionResult
        Dim eReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' A document with no merge or auto fields counts as merged without touching Word.
            If oTalveRex.MergeFieldsAndAutoFieldsCount = 0 Then
                Return LEAPFunctionResult.Success
            End If

            ' A failed field-length check returns Failure without any error dialog.
            If WordWordXPFieldInconsistency.Analyse38FieldLength(oTalveRex, True) <> LEAPFunctionResult.Success Then Return eReturn

            ' Only a document that is not yet a merge main document is made a form letter and
            ' attached to the merge file as text. An existing merge setup is left as it is.
            If oTalveRex.WordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument Then
                oTalveRex.WordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

                _logger.Debug("Calling MailMerge.OpenDataSource")
                oTalveRex.WordDocument.MailMerge.OpenDataSource(oTalveRex.MergeFilePath, Microsoft.Office.Interop.Word.WdOpenFormat.wdOpenFormatText, , , False)
                _logger.Debug("Finished with MailMerge.OpenDataSource")
            End If

            ' Shows merged results instead of field codes.
            oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = False

            eReturn = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return eReturn
    End Function

    Private Sub PrintDocument(oTalveRex As TalveRexument)
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            '"Bypasses" the display of the file type alert message when the Print Provider disabled.
            WordApplication.DisplayAlerts = wdAlertsNone
            oTalveRex.WordDocument.Activate()
            oTalveRex.WordDocument.PrintOut(Background:=False)
            _logger.Debug("PrepareWordDocument - PrintDocument - called WordDocument.PrintOut().")
            WordApplication.DisplayAlerts = -1
            eResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        _logger.Debug($"PrintDocument: {eResult}")
    End Sub

    ''' <summary>
    ''' Merges the Word document and saves it as a Word or PDF document.
    ''' </summary>
    ''' <param name="oTalveRex">LEAP's Word document object.</param>
    ''' <param name="sWordMergeFileNamePath">LEAP's Word XML document.</param>
    ''' <param name="sFileNamePath">This is the full path and file name of the MS Word document.</param>
    ''' <param name="sPDFDocumentName">This is the full path and file name of the PDF document (if set).</param>
    ''' <param name="bCloseDocument">If True then close the MS Word document.</param>
    ''' <param name="bPrintDocument">
    ''' If True then print the MS Word document.
    ''' This is used for LAW's Word Print command.
    ''' </param>
    ''' <param name="bUnlinkFields">If True then remove all the LEAP merge fields.</param>
    Public Function PrepareWordDocument(ByRef oTalveRex As TalveRexument, sWordMergeFileNamePath As String, Optional ByRef sFileNamePath As String = "", Optional sPDFDocumentName As String = "", Optional bCloseDocument As Boolean = True, Optional bPrintDocument As Boolean = False, Optional bUnlinkFields As Boolean = False, Optional bIsMailing As Boolean = False) As LEAPFunctionResult
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oOriginalFileName As IO.FileInfo = Nothing

        Try
            '--Modify extended characters within merge data XML file
            FixLineBreaks(sWordMergeFileNamePath)
            _logger.Debug("FixLineBreaks() complete")

            If OpenWordDocument(oTalveRex, sWordMergeFileNamePath, oOriginalFileName) = LEAPFunctionResult.Failure Then
                _logger.Debug("PrepareWordDocument - OpenWordDocument failed.")
                Return eResult
            End If
            ' Unprotect the document so that the body tagged content controls get merged
            oTalveRex.DocumentUnProtect()
            _logger.Debug("PrepareWordDocument: unprotect executed")
            _logger.Debug("OpenWordDocument() complete")

            ' Content controls are merged only for mailings, and before the field merge.
            If bIsMailing Then
                If Word.MergeDocumentContentControls(oTalveRex, Nothing) = LEAPFunctionResult.Failure Then
                    _logger.Debug("MergeDocumentContentControls() failed.")
                    Return eResult
                End If
                _logger.Debug("MergeDocumentContentControls() complete")
            End If

            If MergeWordDocument(oTalveRex) = LEAPFunctionResult.Failure Then
                _logger.Debug("PrepareWordDocument - MergeWordDocument failed.")
                Return eResult
            End If
            _logger.Debug("MergeWordDocument() complete")

            If bPrintDocument Then
                PrintDocument(oTalveRex)
            End If

            ' Documents that will be closed lose their LEAPUniqueCode and LEAP_GUID elements, so
            ' the saved output carries neither identifier.
            If bCloseDocument Then
                DeleteElement(oTalveRex.LEAPWordCustomPart, "LEAPUniqueCode")
                DeleteElement(oTalveRex.LEAPWordCustomPart, "LEAP_GUID")
            End If

            ' A non-empty PDF name chooses PDF output instead of saving a Word version.
            If Not String.IsNullOrEmpty(sPDFDocumentName) Then
                If PreparePDFDocument(oTalveRex, sPDFDocumentName, sFileNamePath) = LEAPFunctionResult.Failure Then
                    _logger.Debug("PrepareWordDocument - PreparePDFDocument failed.")
                    Return eResult
                End If
                _logger.Debug("PreparePDFDocument() complete")
            Else
                If PrepareWordDocumentVersion(oTalveRex, bUnlinkFields, sFileNamePath, oOriginalFileName, bCloseDocument, bIsMailing) = LEAPFunctionResult.Failure Then
                    _logger.Debug("PrepareWordDocument - PrepareWordDocumentVersion failed.")
                    Return eResult
                End If
                _logger.Debug("PrepareWordDocument - PrepareWordDocumentVersion() complete.")
            End If

            If bCloseDocument Then
                ' 0 closes without saving; every save was already done by the version or PDF step.
                oTalveRex.WordDocument.Close(0)
            End If

            eResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            If Not IsNothing(oTalveRex) And bCloseDocument Then
                ' Releases the COM reference and clears it even after a failure, so later code
                ' sees no stale document.
                ElriZa.Services.Utils.ComObjects.FinalRelease(oTalveRex.WordDocument)
                oTalveRex.WordDocument = Nothing

                ' Embedded Word apps are removed only from .docx outputs. After a PDF export
                ' sFileNamePath ends in .pdf, so this step is skipped.
                If sFileNamePath.ToLower().EndsWith("docx") Then
                    Dim documentPath As String = sFileNamePath
                    ' documentPath is a local copy because a lambda cannot capture the ByRef
                    ' parameter. RunSync blocks until the async removal ends.
                    AsyncUtil.RunSync(Function() RemoveWordAddIn(documentPath))
                End If
            End If
        End Try

        PrepareWordDocument = eResult
    End Function

    Private Sub FixLineBreaks(sWordMergeFileNamePath As String)
        ' An empty path means there is no merge file, so nothing is rewritten.
        If sWordMergeFileNamePath = String.Empty Then
            Return
        End If
        Dim xmlData As String
        xmlData = System.IO.File.ReadAllText(sWordMergeFileNamePath, Encoding.UTF8)
        ' Each &#11; entity in the merge data becomes a CRLF.
        xmlData = xmlData.Replace("&#11;", vbCrLf)
        ' UTF8Encoding(False) writes the file back without a byte-order mark.
        System.IO.File.WriteAllText(sWordMergeFileNamePath, xmlData, New System.Text.UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Turns the merged document back into a plain document and saves it to sFileNamePath. When
    ''' bCloseDocument is False, the open document is then put back on its original file. For
    ''' example, with bCloseDocument False and bUnlinkFields True, the linked version is saved to
    ''' the original path, fields are unlinked, the unlinked copy is saved to sFileNamePath, and the
    ''' document is closed and reopened from the linked original.
    ''' </summary>
    Private Function PrepareWordDocumentVersion(ByRef oTalveRex As TalveRexument, ByRef bUnlinkFields As Boolean, ByRef sFileNamePath As String, ByRef oOriginalFileName As IO.FileInfo, ByRef bCloseDocument As Boolean, Optional bIsMailing As Boolean = False) As LEAPFunctionResult
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim eActiveWindowType As Microsoft.Office.Interop.Word.WdViewType

        ' The current view type is saved so it can be restored later; mailings skip every view
        ' change.
        If Not bIsMailing Then
            eActiveWindowType = CType(oTalveRex.WordDocument.ActiveWindow.View.Type, Microsoft.Office.Interop.Word.WdViewType)
        End If
        Try
            '--Attach the Template, set to false
            With oTalveRex.WordDocument
                '---Change this back to literal
                .MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument
                ' Detaching the template and turning off style updates keeps the saved output from
                ' depending on the template.
                .UpdateStylesOnOpen = False
                .AttachedTemplate = String.Empty

            End With

            ' A selection is created at the document start when none exists.
            If IsNothing(WordApplication.Selection) Then
                _logger.Debug("WordApplication.Selection is nothing - setting the selection range to (0,0).")
                oTalveRex.WordDocument.Range(0, 0).Select()
            End If

            If bIsMailing Then
                DeleteElement(oTalveRex.LEAPWordCustomPart, "LEAPUniqueCode")
                DeleteElement(oTalveRex.LEAPWordCustomPart, "LEAP_GUID")
            End If

            If bUnlinkFields Then
                ' Keeps a copy with its links in the original file before unlinking. The reopen
                ' branch below reads this copy; the half-second pause follows the save.
                WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oOriginalFileName.FullName, WordSaveFormat.None)
                System.Threading.Thread.Sleep(500)
            End If

            If Not bIsMailing Then
                oTalveRex.WordDocument.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
            End If
            ' Stripping happens when the document is being closed or unlinked: merge fields are
            ' unlinked and all custom XML parts deleted. Mailings convert all content controls to
            ' text; other documents convert only the LEAP ones.
            If bCloseDocument Or bUnlinkFields Then
                WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.UnlinkLEAPMergeFields, True)

                Dim customXmlPartService = New CustomXmlPartService()

                ' Removing all the leap or custom opc configuration files
                customXmlPartService.DeleteAllCustomXmlPart(oTalveRex.WordDocument)

                If bIsMailing Then
                    customXmlPartService.ConvertAllContentControlsToText(oTalveRex.WordDocument)
                Else
                    customXmlPartService.ConvertLEAPContentControlsToText(oTalveRex.WordDocument)
                End If
            End If

            ' Marking the attached template as saved stops a save prompt for it.
            oTalveRex.WordDocument.AttachedTemplate.Saved = True

            ' protecting the document in readonly
            oTalveRex.DocumentProtect()
            WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, sFileNamePath, WordSaveFormat.None)


            If bCloseDocument Or bUnlinkFields Then
                'Put a one half second delay in.
                System.Threading.Thread.Sleep(500)

                If Not bIsMailing Then
                    oTalveRex.WordDocument.ActiveWindow.View.Type = eActiveWindowType
                End If
            End If


            ' Only a document that stays open is pointed back to its original file.
            If bCloseDocument = False Then
                If bUnlinkFields = False Then
                    WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oOriginalFileName.FullName, WordSaveFormat.None)
                Else
                    oTalveRex.WordDocument.Close(0)
                    oTalveRex.WordDocument = WordApplication.Documents.Open(oOriginalFileName.FullName, Visible:=False)
                End If

                If bIsMailing Then
                    ' Dictionary.Add throws if either key already exists; that lands in the Catch
                    ' and the method returns Failure.
                    oTalveRex.CustomElementsDictionary.Add("LEAPUniqueCode", oTalveRex.CodeUnique)
                    oTalveRex.CustomElementsDictionary.Add("LEAP_GUID", oTalveRex.InternalGUID.ToString())
                    WriteElements(oTalveRex.LEAPWordCustomPart, oTalveRex.CustomElementsDictionary)
                End If

                ' Field locks, the non-merge state and field-code display are set again on the
                ' document the user keeps working in.
                WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.UnlockFields, True)

                oTalveRex.WordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument

                If WordApplication.Visible = True Then
                    WordApplication.ActiveWindow.View.ShowFieldCodes = True
                End If

                If Not bIsMailing Then
                    oTalveRex.WordDocument.ActiveWindow.View.Type = eActiveWindowType
                End If
            End If

            eResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        PrepareWordDocumentVersion = eResult
    End Function

    Private Function PreparePDFDocument(ByRef oTalveRex As TalveRexument, ByRef sPDFDocumentName As String, ByRef sFileNamePath As String) As LEAPFunctionResult
        Dim eResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            Try
                ' Blank-line suppression has its own Try, so if it fails the PDF export still
                ' runs.
                oTalveRex.WordDocument.MailMerge.SuppressBlankLines = True
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try

            ' Stops Word from refreshing fields during export, so the merged values are written as
            ' they are.
            WordApplication.Options.UpdateFieldsAtPrint = False
            WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, sPDFDocumentName, WordSaveFormat.wdFormatPDF)
            ' The ByRef path is overwritten, so PrepareWordDocument and its caller see the PDF's
            ' location.
            sFileNamePath = sPDFDocumentName
            eResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        _logger.Debug($"PreparePDFDocument: {eResult}")
        _logger.Debug($"PDF Document: {sPDFDocumentName}")

        PreparePDFDocument = eResult
    End Function

    ''' <summary>
    ''' Exports either the text inside the BODY bookmark (Body method) or the whole document
    ''' (Content) to a GUID-named filtered HTML file and builds the request XML from it. It returns
    ''' Nothing on cancel, an empty bookmark, a failed save or any exception, and EmailDocument then
    ''' stops.
    ''' </summary>
    Public Function PrepareDocumentAsContent(ByVal oTalveRex As TalveRexument, emailMethod As WordEmailTypes) As XElement
        Try
            'Preserve the document's name.
            Dim oOriginalFile As New IO.FileInfo(oTalveRex.WordDocument.FullName)
            Dim bHasBodyBookmark As Boolean = oTalveRex.WordDocument.Bookmarks.Exists("BODY")

            '----Create the Body Email Contents
            Dim oHTMLFile As New IO.FileInfo(CombinePath(My.DirectoryPaths.DirectoryPaths.OfficeDocuments.FullName, $"{NewGuid.ToString}.html"))

            'Prepare file as "Content" for the body of the email.
            If emailMethod = WordEmailTypes.Body AndAlso bHasBodyBookmark Then
                'Copy the bookmark and export the body section only.
                Dim oRange As Microsoft.Office.Interop.Word.Range
                ' The range is copied to the clipboard before it is exported.
                oRange = oTalveRex.WordDocument.Bookmarks.Item("BODY").Range
                oRange.Copy()

                ' An empty bookmark returns Nothing, so no e-mail is sent.
                If String.IsNullOrEmpty(oRange.Text) Then Exit Function

                oRange.ExportFragment(oHTMLFile.FullName, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatFilteredHTML)
            ElseIf emailMethod = WordEmailTypes.Body AndAlso MessageBox.Show(" The ""Body"" bookmark does not exist in this document. Do you want to email the full contents instead?", "LEAP", MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> DialogResult.Yes Then
                Exit Function

            Else
                'Export the entire document
                oTalveRex.WordDocument.Content.Copy()

                ' Saving as HTML points the open document at the HTML file, so the saves below
                ' point it back at its original path.
                If WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oHTMLFile.FullName, WordSaveFormat.wdFormatFilteredHTML) = LEAPFunctionResult.Failure Then
                    Exit Function
                End If
            End If

            If oOriginalFile.Extension = ".docx" Then
                ' .docx files are saved back in the default format. Other extensions are saved
                ' twice using their existing format.
                WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oOriginalFile.FullName, WordSaveFormat.wdFormatDocumentDefault)
            Else
                'Create Sample Copy for DOC, DOCM and OTHER FILE EXTENSIONS
                WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oOriginalFile.FullName, WordSaveFormat.None)
                WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oOriginalFile.FullName, WordSaveFormat.None)
            End If

            ' Under Office 2016 only, the document is closed and reopened from its original file,
            ' and the toolbar is shown again.
            If My.AutomationSettings.HostApplication.OfficeVersion = MicrosoftOfficeVersions.Office2016 Then
                oTalveRex.CancelDocument(False, False, False)
                Dim objNewWordDocument As Object = WordApplication.Documents.Open(oOriginalFile.FullName, ReadOnly:=False)
                oTalveRex.WordDocument = objNewWordDocument
                ShowLEAPToolbar()
            End If

            PrepareDocumentAsContent = GetEmailDocumentAsContentXML(oTalveRex, oHTMLFile, True)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Function

    Private Function PrepareDocumentAsPDF(ByVal oTalveRex As TalveRexument) As XElement
        Dim oPDFAttachment As New IO.FileInfo(CombinePath(My.DirectoryPaths.DirectoryPaths.OfficeDocuments.FullName, $"{NewGuid.ToString}.pdf"))

        ' ExportPDF writes to a new GUID-named file in the office documents folder, which the
        ' request XML then refers to.
        oTalveRex.ExportPDF(oPDFAttachment)

        Return GetEmailDocumentXML(oTalveRex, oPDFAttachment)
    End Function

    ''' <summary>
    ''' Opens the saved .docx with the Open XML SDK in editable mode and removes embedded Word apps,
    ''' using the list of whitelisted app IDs from the developer console service. A missing file
    ''' does nothing, and any error is only logged.
    ''' </summary>
    Private Async Function RemoveWordAddIn(documentPath As String) As Task
        Try
            If IO.File.Exists(documentPath) Then
                Using wordDocument = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(documentPath, True)
                    Dim developerConsoleService = ServiceLocator.Resolve(Of IDeveloperConsoleService)()
                    Dim whitelistedOfficeAppIds = Await developerConsoleService.GetWhitelistedOfficeAppIds()
                    Dim contentService As New WebExtensionPartService()
                    contentService.RemoveWordApps(wordDocument, whitelistedOfficeAppIds)
                End Using
            End If
        Catch ex As Exception
            _logger.Error(ex, "Failed to Remove Word App")
        End Try
    End Function

#End Region
End Module
