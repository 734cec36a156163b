' Word automation helpers used around opening, updating and printing a document. One group records
' cursor and character-count values in the document's custom XML part and unlocks fields left from
' a previous merge. Another dispatches follow-up work by the document's action and prints one
' merged copy per display sequence as a single combined file. A last group briefly toggles header
' and footer field codes. Global Word flags (AutoExecHasFired, ExitDocumentChangeEvent,
' ActionInProgress) are read or set here, and each one set is put back to its resting value before
' returning.
Imports System.Threading
Imports BrilaTro.Tools
Imports BrilaTro.WordCustomPart
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Models
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Office.Core
Imports ElriZa.Services.DI
Imports ElriZa.Services.Logging

Namespace OfficeApplications.Word
Module WordOpenAndUpdate

    Private ReadOnly _logger As ILogger = ElriZa.Services.Logging.LoggerFactory.Create("WordOpenAndUpdate")

    ''' <summary>
    ''' Runs the startup routine on demand if a document event arrives before AutoExec has fired;
    ''' any failure is only logged.
    ''' </summary>
    Public Sub PreEmptDocumentChangedEvent()

        Try
            If Word.AutoExecHasFired = False Then
                WordMain.AutoExecRoutine()
            End If
        Catch ex As Exception
            _logger.[Error](ex)
        End Try

    End Sub

    Public Sub ClearAndCreateLEAPData(oDocument As Object)

        Try

            ' CAN'T GET OBJECT, BUT GET CUSTOM PART
            Dim oCustomPart As CustomXMLPart = Nothing

            ' The part is fetched once for writing, while the existence and value checks below
            ' read through the document itself.
            oCustomPart = LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(oDocument, "http://LEAPWordCustomPart.com")
            ' A stored start position is kept only if it is numeric; a missing element or a value
            ' such as "abc" is replaced by the current Selection.Start.
            If LEAPWordCustomPartTools.DoesElementExist(oDocument, "LEAPCursorStartPosition") Then
                If Not IsNumeric(LEAPWordCustomPartTools.ReadElementValueUsingDocument(oDocument, "LEAPCursorStartPosition")) Then
                    LEAPWordCustomPartTools.WriteOneElement(oCustomPart, "LEAPCursorStartPosition", CStr(Word.WordApplication.Selection.Start))

                End If
            Else
                LEAPWordCustomPartTools.WriteOneElement(oCustomPart, "LEAPCursorStartPosition", CStr(Word.WordApplication.Selection.Start))
            End If

            If LEAPWordCustomPartTools.DoesElementExist(oDocument, "LEAPCursorEndPosition") Then
                If Not IsNumeric(LEAPWordCustomPartTools.ReadElementValueUsingDocument(oDocument, "LEAPCursorEndPosition")) Then
                    LEAPWordCustomPartTools.WriteOneElement(oCustomPart, "LEAPCursorEndPosition", CStr(Word.WordApplication.Selection.End))

                End If
            Else
                LEAPWordCustomPartTools.WriteOneElement(oCustomPart, "LEAPCursorEndPosition", CStr(Word.WordApplication.Selection.End))
            End If

            ' Unlike the cursor positions, the character count is overwritten on every call.
            LEAPWordCustomPartTools.WriteOneElement(oCustomPart, "LEAPCharacterCount", oDocument.Characters.Count.ToString)

        Catch ex As Exception
            _logger.[Error](ex)
            ' Unlike PreEmptDocumentChangedEvent, failures here are shown to the user as well as
            ' logged.
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")

        End Try

    End Sub

    Public Sub UnbindAndUnlockPreviousMerge(oTalveRex As TalveRexument)

        ' Normally only the merge's fields are unlocked; a document that was just opened has all
        ' of its fields unlocked instead.
        Dim Action1 As ElriZaActions = ElriZaActions.UnlockFields

        Try
            If oTalveRex.DocumentJustOpened Then
                Action1 = ElriZaActions.UnlockAllFields
            End If
            WordAutoFields.EnumerateDocumentFields(oTalveRex, Action1, True)
            ' Marks the document as no longer a mail merge main document before the name change is
            ' reversed.
            oTalveRex.WordDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument
            WordWordXPFieldInconsistency.RunNameChangeInReverse(oTalveRex)

        Catch ex As Exception
            _logger.[Error](ex)
        End Try

    End Sub

    Public Sub CallExternalProcess1(oTalveRex As TalveRexument)

        ' With Resume Next, a failure inside any branch is skipped silently and the method returns
        ' normally.
        On Error Resume Next

        ' Actions not listed here do nothing.
        Select Case oTalveRex.Action

            Case ElriZaActions.OpenDocument
                If oTalveRex.PasteIntoContainerThenMerge Then
                    WordFunctionalityMessages.PasteSelectionIntoNewContainer(oTalveRex)
                End If

            Case ElriZaActions.CloseDocument
                oTalveRex.WordDocument.Close()

            Case ElriZaActions.CancelDocument
                WordFunctionalityMessages.CancelDocumentNoPrompt(oTalveRex)

            Case ElriZaActions.MultiplePrintMailings, ElriZaActions.PrintAndClose, ElriZaActions.PrintAndSave
                WordFunctionalityMessages.PerformPrintRoutine(oTalveRex)

        End Select

    End Sub

    Public Function MultiplePrint(ByVal oTalveRex As TalveRexument) As LEAPFunctionResult

        ' Without print XML it fails at once, before settings are read or the document is touched.
        If oTalveRex.MultiplePrintXml Is Nothing Then
            Return LEAPFunctionResult.Failure
        End If

        ' Collects every temporary copy made below; the files are only deleted when Start runs in
        ' Finally.
        Dim tempFileDeleter As Deletetor = New Deletetor()
        Dim oSettings As AutomationWordSettings = WordMiscellaneous.GetWordSettings()
        Dim talveRexInfo As ITalveRexumentInfo = oTalveRex.GetTalveRexumentInfo
        Dim MultiplePrintFunctionResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim fieldHighlightService As IFieldHighlightService = ServiceLocator.Resolve(Of IFieldHighlightService)()

        Try

            StatusForm.StatusFormShow("Preparing for Multiple Print...")

            ' Field shading is removed before the copies are saved and restored in Finally,
            ' whether or not printing succeeded.
            If oSettings.ShadeContentControlFields Then
                fieldHighlightService.UnhighlightAllFields(talveRexInfo)
            End If

            oTalveRex.WordDocument.Application.ScreenUpdating = False

            Dim listOfFiles As New List(Of String)
            Dim defaultClientCode As String = oTalveRex.MultiplePrintXml.Element("File_Code").Value

            ' Each Card_DisplaySequence element gives one merge under the same File_Code, followed
            ' by one saved copy. For example, three sequence elements give up to three files,
            ' because a copy is only listed when SavedCopyFile is set.
            For Each xTableOrder In oTalveRex.MultiplePrintXml.Elements("Card_DisplaySequence")
                talveRexInfo.DefaultTableId = defaultClientCode
                talveRexInfo.DefaultTableOrder = xTableOrder.Value
                Word.MergeDocumentContentControls(talveRexInfo)
                WordMiscellaneous.SaveACopy(oTalveRex, False)

                If oTalveRex.SavedCopyFile IsNot Nothing Then
                    listOfFiles.Add(oTalveRex.SavedCopyFile.FullName)
                    tempFileDeleter.AddFile(oTalveRex.SavedCopyFile.FullName)
                End If

            Next

            Dim mergeRowValues As List(Of String()) = Nothing
            ' Merge rows are read only when the document has merge fields; otherwise Nothing is
            ' passed to the combine service.
            Dim hasMergeFields As Boolean = oTalveRex.MergeFieldCount > 0

            If hasMergeFields Then
                Global_mMiscellaneous.FixMergeFile(oTalveRex.MergeFilePath)
                mergeRowValues = ReadMergeFile(oTalveRex.MergeFilePath)
            End If

            Dim asposeCombineDocumentsService As New AsposeCombineDocumentsService()
            ' A blank path from the combine step means nothing is printed, but the result below is
            ' still decided by the merge fields.
            Dim savedDocumentCopy As String = asposeCombineDocumentsService.CombineDocuments(listOfFiles, mergeRowValues)

            StatusForm.StatusFormHide()

            ' The in-progress flag marks this print as a multiple print for content controls;
            ' Finally resets it to None.
            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.MultiplePrintForContentControl

            If Not String.IsNullOrWhiteSpace(savedDocumentCopy) Then
                ' Background:=False makes PrintOut return only after the job has been spooled, so
                ' the cleanup in Finally does not race the print.
                oTalveRex.WordDocument.Application.PrintOut(Background:=False, FileName:=savedDocumentCopy)
            End If

            'got to update record, if 'merge_field_count' > 0 then have to leave it and can't
            'update status to completed.
            If hasMergeFields Then
                'Want to do update of LEAP fields just to be sure.
                WordXMLToLEAP.UpdateTalveRexumentXMLONE(oTalveRex, UpdateRecordType.Standard)
                ' With merge fields present the record is left open, and the caller receives
                ' MoreInformationRequired instead of Success.
                MultiplePrintFunctionResult = LEAPFunctionResult.MoreInformationRequired
            Else
                Word.MergeDocumentContentControls(oTalveRex, Nothing)
                MultiplePrintFunctionResult = LEAPFunctionResult.Success
            End If

        Catch ex As Exception

            _logger.[Error](ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")


        Finally

            ' Cleanup runs on success and on error. It clears MultiplePrintXml and SavedCopyFile
            ' so that a later call starts fresh, then starts deleting the temporary copies.
            If oSettings.ShadeContentControlFields Then
                fieldHighlightService.HighlightAllFields(talveRexInfo)
            End If

            WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.None
            oTalveRex.WordDocument.Application.ScreenUpdating = True
            oTalveRex.MultiplePrintXml = Nothing
            oTalveRex.SavedCopyFile = Nothing
            tempFileDeleter.Start()

        End Try

        Return MultiplePrintFunctionResult

    End Function

    ''' <summary>
    ''' Parses a tab-delimited merge file with quoted fields into one string array per line. No
    ''' header line is skipped, so a file with a header and two data lines gives three arrays. A
    ''' malformed line is logged, reported in a message box and left out, and parsing carries on.
    ''' </summary>
    Private Function ReadMergeFile(mergefilePath As String) As List(Of String())

        Dim parsedMergeRows = New List(Of String())

        Using parser As New TextFieldParser(mergefilePath)
            parser.TextFieldType = FieldType.Delimited
            parser.Delimiters = {vbTab}
            parser.HasFieldsEnclosedInQuotes = True
            While Not parser.EndOfData
                Try
                    Dim parsedRow = parser.ReadFields()
                    parsedMergeRows.Add(parsedRow)
                Catch ex As MalformedLineException
                    _logger.[Error](ex)
                    MsgBox("Line " & ex.Message &
                              " is invalid.  Skipping")
                End Try
            End While
        End Using

        Return parsedMergeRows
    End Function

    Public Sub ToggleUpdateFooterHeader(oTalveRex As TalveRexument)

        Dim oSection As Object = Nothing
        Dim oHeaderFooter As Object = Nothing

        Try

            ' The flag is raised while field codes are toggled. It is lowered after the Try block,
            ' so it is also reset when an error is caught.
            Word.ExitDocumentChangeEvent = True

            For Each oSection In oTalveRex.WordDocument.Sections

                If oSection IsNot Nothing Then
                    'process fields in headers, then footers
                    For Each oHeaderFooter In oSection.Headers
                        If oHeaderFooter IsNot Nothing Then
                            ' Headers and footers without fields are left untouched.
                            If oHeaderFooter.Range.Fields.Count > 0 Then
                                ToggleFieldsWithinHeaderFooter(oHeaderFooter)
                            End If
                        End If
                    Next
                    For Each oHeaderFooter In oSection.Footers
                        If oHeaderFooter IsNot Nothing Then
                            If oHeaderFooter.Range.Fields.Count > 0 Then
                                ToggleFieldsWithinHeaderFooter(oHeaderFooter)
                            End If
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            _logger.[Error](ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        oSection = Nothing
        oHeaderFooter = Nothing

        Word.ExitDocumentChangeEvent = False

    End Sub

    ''' <summary>
    ''' Toggles the field codes twice with a 50 ms pause between, so when both calls succeed the
    ''' display ends as it began. Each toggle has its own Try, so a failure in the first still lets
    ''' the second run.
    ''' </summary>
    Private Sub ToggleFieldsWithinHeaderFooter(oHeaderFooter As Object)
        Try
            oHeaderFooter.Range.Fields.ToggleShowCodes()
        Catch ex As Exception
            _logger.[Error](ex)
        End Try
        Thread.Sleep(50)
        Try
            oHeaderFooter.Range.Fields.ToggleShowCodes()
        Catch ex As Exception
            _logger.[Error](ex)
        End Try

    End Sub

End Module

End Namespace
