' Helper routines for a Word add-in that work on a TalveRexument wrapper and the running Word
' application: parsing merge-field codes, checking lock states and selections, applying stored
' container data and, above all, saving. WordAutoSaveDocument drives a save by hiding signature
' fields and highlighting, rewriting custom XML parts and the LEAPWordCustomPart, setting
' field-code and mail-merge view state, writing the file, optionally writing a version copy
' through SaveACopy, then reattaching the merge data source and restoring the view.
' SetCustomWordPartBeforeSave records the cursor range and character count that HasDocumentChanged
' later compares against. For existing precedents, ClearCustomXMLAndContentControls and
' RestoreCustomXML must bracket each file write so bound values are blanked only in the written
' file.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports BrilaTro.DocumentVariable
Imports BrilaTro.My
Imports BrilaTro.My.Resources
Imports BrilaTro.OfficeApplications.Word.Constants
Imports BrilaTro.OfficeApplications.Word.WordActions
Imports BrilaTro.OfficeApplications.Word.WordAutoFields
Imports BrilaTro.OfficeApplications.Word.WordFieldCheckVBCRLF
Imports BrilaTro.OfficeApplications.Word.WordMiscellaneous
Imports BrilaTro.OfficeApplications.Word.WordStringManipulation
Imports BrilaTro.OfficeApplications.Word.WordWordXPFieldInconsistency
Imports BrilaTro.Public
Imports BrilaTro.Tools
Imports BrilaTro.Tools.WindowsAPI
Imports BrilaTro.WordCustomPart
Imports ElriZa.Content.Interop
Imports ElriZa.Content.Models
Imports ElriZa.Content.Repository
Imports ElriZa.Content.Repository.XmlConverterFactory
Imports ElriZa.Services
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.DI
Imports ElriZa.Services.Interfaces
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Utilities.Extensions
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Newtonsoft.Json.Linq
Imports W = Microsoft.Office.Interop.Word

Namespace OfficeApplications.Word
Public Module WordMiscellaneous

#Region "Constants"

    ''' <summary>
    ''' COM error code checked in WordAutoSaveDocument's COMException handler; a match logs an error
    ''' and shows an expected-error message, while any other COMException is only logged at debug
    ''' level, and in both cases the save returns Failure.
    ''' </summary>
    Private Const CannotTurnOffDesignModeErrorCode As Long = -2146822016
    ''' <summary>
    ''' Namespace of the document-fields custom XML part; ClearDocumentFieldsCustomXml selects by it
    ''' and stores the original XML under it as the dictionary key that RestoreCustomXML later uses.
    ''' </summary>
    Private Const LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART As String = "http://TalveRexumentFields.com"
    ''' <summary>
    ''' Namespace of the conditional-fields custom XML part, used the same way by
    ''' ClearConditionalFieldsCustomXml and RestoreCustomXML.
    ''' </summary>
    Private Const LEAP_CONDITIONAL_FIELDS_CUSTOMXMLPART As String = "http://LEAPConditionalFields.com"
#End Region

#Region "Module Level Fields"

    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordMiscellaneous")
    ''' <summary>
    ''' Resolved once, when the module is first used; HasDocumentChanged resolves its own instance
    ''' from the service locator instead of using this field.
    ''' </summary>
    Private ReadOnly _fieldHighlightService As IFieldHighlightService = ServiceLocator.Resolve(Of IFieldHighlightService)
#End Region

    ''' <summary>
    ''' Late-bound call; On Error Resume Next discards any failure, so the caller gets no sign that
    ''' activation did not happen.
    ''' </summary>
    Public Sub LEAPActivateDocument(ByVal oDocument As Object)
        On Error Resume Next
        oDocument.Activate()
    End Sub

    ''' <summary>
    ''' Same late-bound, error-swallowing pattern as LEAPActivateDocument, applied to a window
    ''' object.
    ''' </summary>
    Public Sub LEAPActivateWindow(ByVal oWindow As Object)
        On Error Resume Next
        oWindow.Activate()
    End Sub

    ''' <summary>
    ''' Snapshots the window's field-code view and, for merged form-letter documents, the mail-merge
    ''' field-code view into the wrapper; the last block of WordAutoSaveDocument puts these back
    ''' after a failed save. A Nothing wrapper is ignored.
    ''' </summary>
    Public Sub SetFieldDisplay(ByVal oTalveRex As TalveRexument)
        Try
            If IsNothing(oTalveRex) Then Exit Sub

            oTalveRex.ActiveWindowFieldCodes = WordApplication.ActiveWindow.View.ShowFieldCodes

            ' MailMerge settings are read only when the document is merged and is a form letter;
            ' otherwise MailMergeFieldCodes keeps its previous value.
            If oTalveRex.DocumentNotMerged = False Then
                If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                    oTalveRex.MailMergeFieldCodes = oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes
                End If
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Splits a merge field code into its name and its switch text, both passed ByRef. Example:
    ''' "MERGEFIELD Client \* Upper" leaves sMergeFieldName "Client" and sFormatString "\* Upper".
    ''' Without a backslash only the name is trimmed and sFormatString is left untouched. Failure is
    ''' returned only when an exception is caught and logged.
    ''' </summary>
    Public Function GetFieldNameAndFormatSwitch(ByRef sFormatString As String,
                                                ByRef sMergeFieldName As String) As LEAPFunctionResult
        Dim lLocator As Long

        GetFieldNameAndFormatSwitch = LEAPFunctionResult.Failure

        Try
            ' The keyword is removed with a text (case-insensitive) comparison, so "mergefield"
            ' and "MERGEFIELD" are both stripped before the result is trimmed.
            sMergeFieldName = Trim(Replace97(sMergeFieldName, "MERGEFIELD", String.Empty, 1, -1, CompareMethod.Text))
            lLocator = InStr(1, sMergeFieldName, "\", vbTextCompare)
            ' Worked trace: for "Client \* Upper" (length 15) the backslash is at 1-based position
            ' 8, so Right takes 15 - 8 + 1 = 8 characters, "\* Upper", and Left takes the 7
            ' characters before it, trimmed to "Client".
            If lLocator > 0 Then
                sFormatString = Trim(Right(sMergeFieldName, Len(sMergeFieldName) - lLocator + 1))
                sMergeFieldName = Trim(Left(sMergeFieldName, lLocator - 1))
            End If
            GetFieldNameAndFormatSwitch = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Parses a DOCVARIABLE code by running the merge-field parser first, which splits off the
    ''' switch text at the first backslash, then stripping the DOCVARIABLE keyword. Example:
    ''' "DOCVARIABLE Matter \* MERGEFORMAT" gives name "Matter" and format "\* MERGEFORMAT".
    ''' </summary>
    Public Function GetFieldDocVariableNameAndFormatSwitch(ByRef sFormatString As String,
                                                           ByRef sDocVariableName As String) As LEAPFunctionResult


        GetFieldDocVariableNameAndFormatSwitch = LEAPFunctionResult.Failure

        Try
            ' The helper's result is not checked; it logs its own exceptions, so keyword stripping
            ' below still runs on whatever text it left.
            GetFieldNameAndFormatSwitch(sFormatString, sDocVariableName)
            sDocVariableName = Trim(Replace97(sDocVariableName, "DOCVARIABLE", String.Empty, 1, -1, CompareMethod.Text))

            GetFieldDocVariableNameAndFormatSwitch = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Appends sMergeFieldName only if no element already equals it, growing the array by one.
    ''' iDocumentFieldsIndexer is the next free slot and must match the array's used length.
    ''' Example: a one-element array holding "" with indexer 0 takes "Client" into slot 0 (ReDim to
    ''' upper bound 0 keeps size 1) and the indexer becomes 1; the next new name grows it to two
    ''' elements. An unallocated array makes UBound throw, which is logged and shown to the user.
    ''' </summary>
    Public Sub AddFieldToArray(ByVal sMergeFieldName As String,
                               ByRef sDocumentFields() As String,
                               ByRef iDocumentFieldsIndexer As Integer)
        Try
            Dim l As Long

            For l = 0 To UBound(sDocumentFields)
                If sDocumentFields(l) = sMergeFieldName Then Exit Sub
            Next

            ReDim Preserve sDocumentFields(iDocumentFieldsIndexer)
            sDocumentFields(iDocumentFieldsIndexer) = sMergeFieldName
            iDocumentFieldsIndexer = iDocumentFieldsIndexer + 1

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns 2 when the merge file has a field whose name matches ignoring case, otherwise 1; an
    ''' exception, such as a field whose name is Nothing, is logged and shown and also yields 1.
    ''' </summary>
    Public Function CheckFieldInNameArray(ByVal oMergeFile As DorvoVio,
                                          ByVal sMergeFieldName As String) As Long

        CheckFieldInNameArray = 1

        Try
            For Each oField As DorvoVio.LEAPMergeField In oMergeFile.Fields
                If oField.FieldName.ToUpper = sMergeFieldName.ToUpper Then
                    CheckFieldInNameArray = 2
                    Exit Function
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' Success unless the wrapper demands a BODY bookmark and the document lacks one, in which case
    ''' the user sees a critical message before Failure is returned. WordAutoSaveDocument treats
    ''' Failure as a reason to abandon a precedent save.
    ''' </summary>
    Friend Function DocumentContainsBodyBookmark(ByVal oTalveRex As TalveRexument) As LEAPFunctionResult
        DocumentContainsBodyBookmark = LEAPFunctionResult.Success
        If oTalveRex.ForceBodyBookmark Then
            If Not oTalveRex.WordDocument.Bookmarks.Exists("BODY") Then
                DocumentContainsBodyBookmark = LEAPFunctionResult.Failure
                MsgBox(MessageMissingBodyBookmark, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Critical, AutomationSettings.ApplicationName)
            End If
        End If
        _logger.Debug($"DocumentContainsBodyBookmark: {DocumentContainsBodyBookmark}")
    End Function

    ''' <summary>
    ''' Decides whether a save is needed. It first sets SaveWithCodes and the field-code views as
    ''' WordAutoSaveDocument would, then compares the live cursor start, cursor end and character
    ''' count with the values SetCustomWordPartBeforeSave stored at the last save, and finally
    ''' checks the fill-in and insert-pane flags. The result starts True, so any mismatch, flag or
    ''' exception reports a change; the first reason found is logged with the elapsed time. The view
    ''' settings it applies stay in place after it returns.
    ''' </summary>
    Public Function HasDocumentChanged(ByVal oTalveRex As TalveRexument) As Boolean
        Dim sFailureReason As String = String.Empty
        HasDocumentChanged = True

        Dim stopWatch = System.Diagnostics.Stopwatch.StartNew()

        Try
            ' Highlighting is removed here as WordAutoSaveDocument does before it records the
            ' stored values; this function does not reapply it.
            If GetWordSettings().ShadeContentControlFields Then
                Dim documentProvider = oTalveRex.GetTalveRexumentInfo()
                ServiceLocator.Resolve(Of IFieldHighlightService).UnhighlightAllFields(documentProvider)
            End If

            ' 1. Set The View just as it should be when we save
            If oTalveRex.IsPrecedent Then
                ' Precedents always save field codes; the merge-field code view is switched on
                ' only for merged form letters.
                oTalveRex.SaveWithCodes = True
                If oTalveRex.DocumentNotMerged = False Then
                    If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                        oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = True
                    End If
                End If
                WordApplication.ActiveWindow.View.ShowFieldCodes = False
            Else
                ' For other documents, codes are saved only when CheckFieldValueVBCRLFInShape
                ' reports True; this mirrors the same choice in WordAutoSaveDocument.
                If WordFieldCheckVBCRLF.CheckFieldValueVBCRLFInShape(oTalveRex.WordDocument, False) Then
                    oTalveRex.SaveWithCodes = True
                    If oTalveRex.DocumentNotMerged = False Then
                        If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                            oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = True
                        End If
                    End If
                    WordApplication.ActiveWindow.View.ShowFieldCodes = False
                Else
                    oTalveRex.SaveWithCodes = False
                    If Not oTalveRex.DocumentNotMerged Then
                        If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                            oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = False
                        End If
                    End If
                    WordApplication.ActiveWindow.View.ShowFieldCodes = False
                End If
            End If

            ' 2. Check Entire Document
            Dim CurrentSelectionStart As String = WordApplication.Selection.Start
            ' The expected values come back from the custom part as text; Convert.ToInt64 throws
            ' on text that is not a number, which lands in the Catch and leaves the result True.
            ' Example: stored "120" against a live start of 121 reports a change with reason
            ' "LEAPCursorStartPosition E:120 <> A:121".
            Dim ExpectedSelectionStart As String = ReadElementValue(oTalveRex.LEAPWordCustomPart, "LEAPCursorStartPosition")
            If Convert.ToInt64(ExpectedSelectionStart) <> CurrentSelectionStart Then
                sFailureReason = $"LEAPCursorStartPosition E:{ExpectedSelectionStart} <> A:{CurrentSelectionStart}"
                Exit Try
            End If
            Dim CurrentSelectionEnd As String = WordApplication.Selection.End
            Dim ExpectedSelectionEnd As String = ReadElementValue(oTalveRex.LEAPWordCustomPart, "LEAPCursorEndPosition")
            If Convert.ToInt64(ExpectedSelectionEnd) <> CurrentSelectionEnd Then
                sFailureReason = $"LEAPCursorEndPosition E:{ExpectedSelectionEnd} <> A:{CurrentSelectionEnd}"
                Exit Try
            End If
            ' The character count is compared as text, so the stored string must match the live
            ' count's text exactly.
            Dim iCharCount As String = oTalveRex.WordDocument.Characters.Count
            Dim ExpectedCharCount As String = ReadElementValue(oTalveRex.LEAPWordCustomPart, "LEAPCharacterCount")
            If ExpectedCharCount <> iCharCount Then
                sFailureReason = $"LEAPCharacterCount E:{ExpectedCharCount} <> A:{iCharCount}"
                Exit Try
            End If

            ' Even with an unchanged cursor and length, run fill-ins or pending insert-pane
            ' changes still count as a change.
            If oTalveRex.FillinsHaveRun Then
                sFailureReason = "Fillins have run"
                Exit Try
            End If
            If oTalveRex.RobinHavePendingChanges Then
                sFailureReason = "Insert Pane 'Robin' have pending changes"
                Exit Try
            End If

            ' Reached only when every check above passed.
            HasDocumentChanged = False

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try

        stopWatch.Stop()
        _logger.Debug($"HasDocumentChanged: {HasDocumentChanged} ({sFailureReason}) ({stopWatch.Elapsed})")
    End Function

    ''' <summary>
    ''' Detects a selected comment card by attempting the mail-merge setup: it sets the form-letter
    ''' type, opens the merge data source and hides field codes. If Word rejects this with an error
    ''' whose message contains the comment-card text, True is returned; any other error is logged
    ''' and gives False. When no error occurs the data source stays attached.
    ''' </summary>
    Public Function HasPendingActiveModernComment(oTalveRex As TalveRexument)
        Try
            With oTalveRex.WordDocument.MailMerge
                .MainDocumentType = wdFormLetters
                .OpenDataSource(oTalveRex.MergeFilePath)
                .ViewMailMergeFieldCodes = False
            End With
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            If ex.Message.Contains("method or property is not available because comment card is selected in pane") Then
                Return True
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' True when the current selection lies in the comments story, meaning the cursor is inside a
    ''' comment; the wrapper argument does not affect the result.
    ''' </summary>
    Public Function HasActiveExistingModernComment(oTalveRex As TalveRexument)
        Dim rngSelection As Range = WordApplication.Selection.Range().Duplicate

        If rngSelection.StoryType = WdStoryType.wdCommentsStory Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Resolves the settings service on each call; nothing is cached in this module.
    ''' </summary>
    Public Function GetWordSettings() As AutomationWordSettings
        Return ServiceLocator.Resolve(Of IAutomationSettingsService).GetWordSettings()
    End Function

    Public Function GetGeneralSettings() As AutomationGeneralSettings
        Return ServiceLocator.Resolve(Of IAutomationSettingsService).GetGeneralSettings()
    End Function

    ''' <summary>
    ''' Saves document
    ''' </summary>
    Public Function WordAutoSaveDocument(ByVal oTalveRex As TalveRexument, ByVal bSaveVersion As Boolean,
                                         Optional ByVal isSaveAndClose As Boolean = False,
                                         Optional ByVal generateNewDocumentVersionId As Boolean = True) As LEAPFunctionResult
        ' The result starts as Failure and becomes Success only at the very end. Each early Exit
        ' Try first undoes the temporary changes made so far (signature fields, highlighting,
        ' conditional-field edit view), and the code after the Try reprotects the document and, on
        ' failure, restores the view settings captured by SetFieldDisplay.
        WordAutoSaveDocument = LEAPFunctionResult.Failure
        Dim stopWatch = System.Diagnostics.Stopwatch.StartNew()

        Try
            ' Screen updating is switched off for the whole save; the last Finally always sets it
            ' back to True, whatever it was on entry.
            WordApplication.ScreenUpdating = False
            Dim customXml = ServiceLocator.Resolve(Of ICustomXmlService)
            ' Unreferenced custom XML and merge-field signature XML are removed before anything is
            ' recorded or written, so neither reaches the saved file.
            customXml.CleanupUnreferencedCustomXml(oTalveRex.WordDocument)
            oTalveRex.CleanUpMergeFieldSignatureCustomXml()

            ' N.B. Need to hide conditionally visible sig fields prior to save or sig images will get removed because there is not valid fieldvalue custom xml with guid.
            ' We get them back in the ShowSignatures call at end of this function.
            Dim isESignatureFieldsVisible = oTalveRex.IsESignatureFieldsVisible
            ' Remembered so the fields are shown again on the failure exits and, unless
            ' isSaveAndClose is True, on success.
            If isESignatureFieldsVisible Then
                oTalveRex.HideESignatureFields()
            End If

            ' With generateNewDocumentVersionId False, the next step reads the existing version id
            ' back from this store instead of making a new GUID.
            Dim documentStore = New WordDocumentDataStore(oTalveRex.WordDocument)

            ' the document version guid is tied to the desktop document instance and needs to be updated every save. 
            oTalveRex.DocumentVersionId = If(generateNewDocumentVersionId, Guid.NewGuid().ToString(), customXml.GetDocumentVersionId(documentStore))

            Dim talveRexument = oTalveRex.GetTalveRexumentInfo()

            customXml.UpdateTalveRexumentData(talveRexument, documentStore, False, False)

            ' Read once and reused, so the same setting decides both unhighlighting now and
            ' rehighlighting on each exit.
            Dim wordSetting = GetWordSettings()
            If wordSetting.ShadeContentControlFields Then
                _fieldHighlightService.UnhighlightAllFields(talveRexument)
            End If

            ' N.B. You CANNOT save in View mode! (app.screenupdating shows edit mode,
            ' so we toggle this whilst saving)
            Dim currentConditionalFieldEditMode As Boolean = oTalveRex.ConditionalFieldViewManager.EditView
            ' The original edit-view flag is restored on every failure exit, and on success only
            ' when isSaveAndClose is False.
            If currentConditionalFieldEditMode Then
                oTalveRex.ConditionalFieldViewManager.EditView = False
            End If

            ' Add document field flag
            Dim documentFieldsExist = customXml.HasContentControls(CType(oTalveRex.WordDocument, Microsoft.Office.Interop.Word.Document))

            ' Need to clean up the document settings & custom part to ensure it is clean every save.
            customXml.ClearTokenOnTalveRexumentData(oTalveRex.WordDocument)

            ' The content-control flag was computed before ClearTokenOnTalveRexumentData ran and
            ' is written as the text "True" or "False".
            Dim customXmlPartService = New CustomXmlPartService()
            customXmlPartService.AddNewFieldFlagToWordCustomPart(oTalveRex.LEAPWordCustomPart,
                                                                      If(documentFieldsExist, "True", "False"))
            customXmlPartService.DeleteLeapEventsChildren(oTalveRex.WordDocument)

            ' Only NordeDor documents get field locking, merge detaching and precedent validation.
            ' Form letters, or documents with no merge or auto fields, choose SaveWithCodes as
            ' HasDocumentChanged does, but a precedent must also pass the BODY bookmark check; any
            ' other merge document type with fields is saved with codes and field codes shown.
            If oTalveRex.Source = LEAPSource.NordeDor Then
                If CInt(oTalveRex.WordDocument.MailMerge.MainDocumentType) = wdFormLetters OrElse
                   oTalveRex.MergeFieldsAndAutoFieldsCount = 0 Then
                    If oTalveRex.IsPrecedent Then
                        ' A missing BODY bookmark ends the save with Failure after undoing the
                        ' signature, highlighting and edit-view changes.
                        If DocumentContainsBodyBookmark(oTalveRex) <> LEAPFunctionResult.Success Then
                            If isESignatureFieldsVisible Then oTalveRex.ShowESignatureFields()
                            If wordSetting.ShadeContentControlFields Then _fieldHighlightService.HighlightAllFields(talveRexument)
                            If currentConditionalFieldEditMode Then oTalveRex.ConditionalFieldViewManager.EditView = True
                            Exit Try
                        Else
                            oTalveRex.SaveWithCodes = True
                            If oTalveRex.DocumentNotMerged = False Then
                                If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                                    oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = True
                                End If
                            End If
                            WordApplication.ActiveWindow.View.ShowFieldCodes = False
                        End If
                    Else
                        ' Non-precedents save codes only when CheckFieldValueVBCRLFInShape reports
                        ' True.
                        If WordFieldCheckVBCRLF.CheckFieldValueVBCRLFInShape(oTalveRex.WordDocument, False) Then
                            oTalveRex.SaveWithCodes = True
                            If oTalveRex.DocumentNotMerged = False Then
                                If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                                    oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = True
                                End If
                            End If
                            WordApplication.ActiveWindow.View.ShowFieldCodes = False
                        Else
                            oTalveRex.SaveWithCodes = False
                            WordApplication.ActiveWindow.View.ShowFieldCodes = False
                            If oTalveRex.DocumentNotMerged = False Then
                                If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                                    oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = False
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Other merge document types that contain fields are written with field codes
                    ' showing.
                    oTalveRex.SaveWithCodes = True
                    WordApplication.ActiveWindow.View.ShowFieldCodes = True
                End If

                If oTalveRex.Source = LEAPSource.NordeDor Then
                    ' A validation failure hides field codes, turns off the merge-field code view
                    ' for merged form letters, undoes the temporary changes and ends the save with
                    ' Failure.
                    If CheckPrecedentNeedsFurtherValidation(oTalveRex) <> LEAPFunctionResult.Success Then
                        _logger.Debug("CheckPrecedentNeedsFurtherValidation() returned Failure, exiting save")
                        WordApplication.ActiveWindow.View.ShowFieldCodes = False
                        If oTalveRex.DocumentNotMerged = False Then
                            If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                                oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = False
                            End If
                        End If
                        If isESignatureFieldsVisible Then oTalveRex.ShowESignatureFields()
                        If wordSetting.ShadeContentControlFields Then _fieldHighlightService.HighlightAllFields(talveRexument)
                        If currentConditionalFieldEditMode Then oTalveRex.ConditionalFieldViewManager.EditView = True
                        Exit Try
                    End If
                End If

                ' When results are saved, standard merge fields are locked for the write and
                ' unlocked again after it on both the failure and success paths; when codes are
                ' saved, fields are unlocked instead.
                If oTalveRex.SaveWithCodes = False Then
                    Call WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.LockStandardMergeFields, True)
                Else
                    Call WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.UnlockFields, True)
                End If

                ' The form-letter merge type is removed for the write; the data source is
                ' reattached after saving when the document has merge or auto fields and a merge
                ' file path.
                If oTalveRex.DocumentNotMerged = False Then
                    If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                        oTalveRex.WordDocument.MailMerge.MainDocumentType = wdNotAMergeDocument
                    End If
                End If

                Call WordWordXPFieldInconsistency.RunNameChangeInReverse(oTalveRex)
            End If

            ' Stores the cursor range and character count that HasDocumentChanged compares later.
            ' LEAP_GUID is taken out of the custom part for the write and put back after it; the
            ' Finally below writes it again if an exception skipped that step.
            SetCustomWordPartBeforeSave(oTalveRex)
            DeleteElement(oTalveRex.LEAPWordCustomPart, "LEAP_GUID")

            ' And evaluates both operands. An imported NordeDor document is first saved as a new
            ' file in the OfficeDocuments folder, named by ConstructFileName from the current file
            ' name with the Number suffix option, using .docx when the current name has no
            ' extension.
            If oTalveRex.Source = LEAPSource.NordeDor And oTalveRex.ImportedDocument Then
                Dim ext As String = Path.GetExtension(oTalveRex.WordDocument.FullName)
                ' The wrapper's Name is taken from the document name without extension, with
                ' invalid file-name characters replaced by underscores.
                oTalveRex.Name = FileSystem.RemoveInvalidCharsFromFilename(Path.GetFileNameWithoutExtension(oTalveRex.WordDocument.Name), "_"c)
                If String.IsNullOrEmpty(ext) Then ext = LCase(".DOCX")
                oTalveRex.SavedCopyFile = New FileInfo(FileSystem.ConstructFileName(DirectoryPaths.OfficeDocuments.FullName,
                                                                                   Path.GetFileNameWithoutExtension(oTalveRex.WordDocument.FullName), ext,
                                                                                   FileSystem.FileNameSuffix.Number))
                WordDocumentProtection.ProtectDocument(oTalveRex)
                WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oTalveRex.SavedCopyFile.FullName, WordSaveFormat.None)
            End If

            ' Saves the Normal template only if its AutoText count changed.
            SaveAutoTextEntries(oTalveRex)

            'Set any normal template settings
            SaveLEAPTemplate(oTalveRex.WordDocument)
            ' Protection is reapplied just before the file is written.
            WordDocumentProtection.ProtectDocument(oTalveRex)

            Dim originalXMLs = New Dictionary(Of String, String)
            ' Existing precedents have bound values and RawValue text blanked for the write. The
            ' custom part is recorded again afterwards because clearing control text can change
            ' the character count that HasDocumentChanged compares.
            If oTalveRex.IsPrecedent AndAlso oTalveRex.Origin = "Existing" Then
                originalXMLs = ClearCustomXMLAndContentControls(oTalveRex)
                SetCustomWordPartBeforeSave(oTalveRex)
            End If

            Dim SaveStatus As LEAPFunctionResult = WordUpdateDocument.DocumentSave(oTalveRex.WordDocument)

            ' The original custom XML is restored whether or not the write succeeded.
            If oTalveRex.IsPrecedent AndAlso oTalveRex.Origin = "Existing" Then
                RestoreCustomXML(oTalveRex, originalXMLs)
            End If

            ' A failed write returns the save status, unlocks standard merge fields when results
            ' were being saved, reattaches the merge data source if unprotection succeeds, and
            ' undoes the temporary view changes.
            If SaveStatus <> LEAPFunctionResult.Success Then
                WordAutoSaveDocument = SaveStatus
                If oTalveRex.Source = LEAPSource.NordeDor AndAlso oTalveRex.SaveWithCodes = False Then Call WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.UnlockStandardMergeFields, True)
                If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 AndAlso oTalveRex.MergeFilePath <> String.Empty AndAlso WordDocumentProtection.UnprotectDocument(oTalveRex) = LEAPFunctionResult.Success Then
                    oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters
                    oTalveRex.WordDocument.MailMerge.OpenDataSource(oTalveRex.MergeFilePath)
                    WordDocumentProtection.ProtectDocument(oTalveRex)
                End If
                If isESignatureFieldsVisible Then oTalveRex.ShowESignatureFields()
                If wordSetting.ShadeContentControlFields Then _fieldHighlightService.HighlightAllFields(talveRexument)
                If currentConditionalFieldEditMode Then oTalveRex.ConditionalFieldViewManager.EditView = True
                Exit Try
            End If

            ' Reverses the locking applied to standard merge fields before the write.
            If (oTalveRex.Source = LEAPSource.NordeDor AndAlso oTalveRex.SaveWithCodes = False) Then

                ' 7. UNLOCK STANDARD MERGE FIELDS
                Call WordAutoFields.EnumerateDocumentFields(oTalveRex, ElriZaActions.UnlockStandardMergeFields, True)
            End If

            ' Set Read-Only Document to normal view
            AllowReadingLayoutEditing(oTalveRex, True)

            ' Collects documents moved to print view under Office 2013 so they can be switched to
            ' reading view again near the end.
            Dim documentsSetToNormalView As New List(Of Document)

            ' Timing issues with Office 2013: 
            ' When Screen updating is turned off, WordApplication.ActiveWindow.View.Type will be set to Reading when any one document
            ' is opened in ReadingView after App.ScreenUpdating is set to false and WordApplication.Documents.Open() is call. 
            ' Toggle between Read view and Print view before turning off screen updating. 

            If AutomationSettings.HostApplication.OfficeVersion = MicrosoftOfficeVersions.Office2013 AndAlso WordApplication.Documents.Count > 1 Then
                ' Runs only under Office 2013 with more than one document open; documents in
                ' reading or normal view are moved to print view.
                For Each doc As Document In WordApplication.Documents
                    If doc.ActiveWindow.View.Type = WdViewType.wdReadingView Or doc.ActiveWindow.View.Type = WdViewType.wdNormalView Then
                        documentsSetToNormalView.Add(doc)
                        doc.ActiveWindow.View.Type = WdViewType.wdPrintView
                    End If
                Next
            End If

            ' The current screen-updating state is kept and restored after the signature and merge
            ' steps.
            Dim screenUpdating = WordApplication.ScreenUpdating
            WordApplication.ScreenUpdating = False

            ' ShowSignatures is called with False before the version copy and merge reattach, and
            ' with True after them.
            WordSignatures.ShowSignatures(oTalveRex, False)

            ' A version copy is written when requested or when add-ins or a third-party app are
            ' attached; RemoveWordApp then edits that copy on disk. Wait blocks until the edit is
            ' done, and its exceptions are logged inside RemoveWordApp.
            If bSaveVersion OrElse oTalveRex.IsOfficeAddInsAttached OrElse oTalveRex.IsThirdPartyAppIntegrated Then
                WordDocumentProtection.ProtectDocument(oTalveRex)
                SaveACopy(oTalveRex, True)
                RemoveWordApp(oTalveRex.SavedCopyFile.FullName, oTalveRex).Wait()
            End If

            WordCustomPart.LEAPWordCustomPartTools.WriteOneElement(oTalveRex.LEAPWordCustomPart,
                                                                   "LEAP_GUID",
                                                                   oTalveRex.InternalGUID.ToString)

            ' The Finally reprotects the document even if unprotecting or attaching the data
            ' source throws; such an exception still reaches the outer Catch.
            If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 AndAlso
               oTalveRex.MergeFilePath <> String.Empty Then
                Try
                    If WordDocumentProtection.UnprotectDocument(oTalveRex) = LEAPFunctionResult.Success Then
                        With oTalveRex.WordDocument.MailMerge
                            .MainDocumentType = wdFormLetters
                            .OpenDataSource(oTalveRex.MergeFilePath)
                            .ViewMailMergeFieldCodes = False
                        End With
                    End If
                Finally
                    WordDocumentProtection.ProtectDocument(oTalveRex)
                End Try
            End If
            WordSignatures.ShowSignatures(oTalveRex, True)
            WordApplication.ScreenUpdating = screenUpdating

            Dim doc1 As Document
            ' Each document collected for Office 2013 is set to reading view.
            For Each doc1 In documentsSetToNormalView
                doc1.ActiveWindow.View.Type = WdViewType.wdReadingView
            Next

            ' Reverses the earlier AllowReadingLayoutEditing(True) call, which put reading-view
            ' documents into their actual layout for the steps in between.
            AllowReadingLayoutEditing(oTalveRex, False)

            ' View state goes back to hidden codes. Saved is set True so the post-write changes
            ' above, such as the merge reattach and custom-part write, do not leave the document
            ' marked as modified.
            oTalveRex.SaveWithCodes = False
            WordApplication.ActiveWindow.View.ShowFieldCodes = False
            If oTalveRex.DocumentNotMerged = False Then
                If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                    oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = False
                End If
            End If
            oTalveRex.WordDocument.Saved = True

            ' N.B. On repeat seminar test, we were no longer showing the signatures as we left the function
            If Not isSaveAndClose Then
                ' With isSaveAndClose True these three restores are skipped on the success path.
                If isESignatureFieldsVisible Then
                    oTalveRex.ShowESignatureFields()
                End If

                If wordSetting.ShadeContentControlFields Then
                    _fieldHighlightService.HighlightAllFields(talveRexument)
                End If

                If currentConditionalFieldEditMode Then
                    oTalveRex.ConditionalFieldViewManager.EditView = True
                End If
            End If

            WordAutoSaveDocument = LEAPFunctionResult.Success

        Catch e As COMException
            ' Only this COM error is shown to the user; in both branches the result stays Failure.
            If e.ErrorCode = CannotTurnOffDesignModeErrorCode Then
                _logger.Error(e, Nothing)
                ErrorHandlerUtils.ShowExpectedError(e, AutomationSettings.ApplicationName, "")
            Else
                _logger.Debug(e, Nothing)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        Finally
            ' Guarantees LEAP_GUID is back in the custom part even when an exception skipped the
            ' rewrite after the save.
            If Not LEAPWordCustomPartTools.DoesElementExist(oTalveRex.WordDocument, "LEAP_GUID") Then
                WordCustomPart.LEAPWordCustomPartTools.WriteOneElement(oTalveRex.LEAPWordCustomPart,
                                                                       "LEAP_GUID",
                                                                       oTalveRex.InternalGUID.ToString)
            End If
        End Try

        If stopWatch.IsRunning Then
            stopWatch.Stop()
        End If

        ' The elapsed save time is reported together with the document source.
        If Not oTalveRex Is Nothing Then
            stopWatch.SendTimeEventToGoogle("WordAutoSaveDocument", oTalveRex.Source)
        End If

        Try
            ' Runs after every outcome: documents not locked externally are reprotected, and a
            ' failed save of a form letter restores the window and merge field-code views captured
            ' by SetFieldDisplay.
            If oTalveRex.LockType <> WordLockTypes.LockedExternally Then
                WordDocumentProtection.ProtectDocument(oTalveRex)
            End If
            If WordAutoSaveDocument <> LEAPFunctionResult.Success _
               AndAlso oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then

                WordApplication.ActiveWindow.View.ShowFieldCodes = oTalveRex.ActiveWindowFieldCodes

                If oTalveRex.DocumentNotMerged = False Then
                    If oTalveRex.WordDocument.MailMerge.MainDocumentType = wdFormLetters Then
                        oTalveRex.WordDocument.MailMerge.ViewMailMergeFieldCodes = oTalveRex.MailMergeFieldCodes
                    End If
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        Finally
            ' Screen updating ends True regardless of its value when the save started.
            WordApplication.ScreenUpdating = True
        End Try
    End Function

    ''' <summary>
    ''' Writes the values HasDocumentChanged checks into the custom part. Example: with the
    ''' selection at 120 to 135 in a 2048-character document the part stores 120, 135 and 2048;
    ''' moving the cursor to 121 afterwards makes HasDocumentChanged report a change. LEAP_GUID is
    ''' deleted after the write so it is absent until WordAutoSaveDocument writes it back.
    ''' </summary>
    Private Sub SetCustomWordPartBeforeSave(oTalveRex As TalveRexument)
        oTalveRex.CustomElementsDictionary("LEAPCursorStartPosition") = WordApplication.Selection.Start
        oTalveRex.CustomElementsDictionary("LEAPCursorEndPosition") = WordApplication.Selection.End
        oTalveRex.CustomElementsDictionary("LEAPCharacterCount") = oTalveRex.WordDocument.Characters.Count
        WriteElements(oTalveRex.LEAPWordCustomPart, oTalveRex.CustomElementsDictionary)
        DeleteElement(oTalveRex.LEAPWordCustomPart, "LEAP_GUID")
    End Sub

#Region "RemoveWordApp methods from WordUpdateDocument"

    ''' <summary>
    ''' Edits a saved copy on disk with the Open XML SDK, removing add-ins and clearing third-party
    ''' app settings as flagged on the wrapper, then saves the package. It returns at once unless a
    ''' Word app is attached or a third-party app is integrated. Every exception is logged and kept
    ''' inside, so the returned task completes without fault.
    ''' </summary>
    Private Async Function RemoveWordApp(documentFilename As String, oTalveRex As TalveRexument) As Task
        Try
            If Not oTalveRex.IsWordAppAttached AndAlso Not oTalveRex.IsThirdPartyAppIntegrated Then
                Return
            End If

            ' The file has to be free to open for writing; SaveACopy leaves Word pointing at the
            ' original file name again, so the GUID-named copy is not held by the open document.
            Using doc As WordprocessingDocument = WordprocessingDocument.Open(documentFilename, True)
                If oTalveRex.IsOfficeAddInsAttached Then
                    Await WordUpdateDocument.RemoveWordAddIn(doc)
                End If

                If oTalveRex.IsThirdPartyAppIntegrated Then
                    Await WordUpdateDocument.ClearThirdPartyAppSettings(doc, oTalveRex)
                End If

                doc.Save()
            End Using
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Function

#End Region

#Region "Save Copy"

    ''' <summary>
    ''' True when the document's custom XML contains asks or a template.
    ''' </summary>
    Private Function CheckHasWordApp(wordDocument As Document) As Boolean
        Dim documentStore = New WordDocumentDataStore(wordDocument)
        Dim customXmlService = ServiceLocator.Resolve(Of ICustomXmlService)
        Return customXmlService.HasLeapAsks(documentStore) OrElse customXmlService.HasTemplate(documentStore)
    End Function

    ''' <summary>
    ''' Writes a version copy next to the document under a new GUID name, then saves the document
    ''' again under its own base name so Word's open document points back to it. A .doc or
    ''' extensionless file becomes .docx in both saves. Example: Letter.doc produces
    ''' &lt;guid&gt;.docx and then Letter.docx in the same folder. With updateStatusbarText each
    ''' stage shows status text and pauses 500 ms.
    ''' </summary>
    Public Sub SaveACopy(oTalveRex As TalveRexument, Optional updateStatusbarText As Boolean = True)
        Dim sTempFile As New FileInfo(oTalveRex.WordDocument.FullName)
        Dim ext = sTempFile.Extension
        Dim fileExtension = ext
        Dim removeListObjects As New Dictionary(Of String, String)

        ' Or evaluates both sides; UCase makes ".doc" and ".DOC" match.
        If String.IsNullOrEmpty(ext) Or UCase(ext) = ".DOC" Then fileExtension = LCase(".DOCX")
        oTalveRex.SavedCopyFile = New FileInfo(CombinePath(sTempFile.Directory.FullName, System.Guid.NewGuid.ToString() & fileExtension))

        If updateStatusbarText Then
            StatusBarText = ReturnEnumDescription(WordAutomationAction.SaveDocumentVersion)
            System.Threading.Thread.Sleep(500)
        End If
        ' Forms design mode is turned off before the document is saved as the copy.
        If oTalveRex.WordDocument.FormsDesign Then oTalveRex.WordDocument.ToggleFormsDesign()
        ' Existing precedents are cleared only for the copy; their original custom XML is restored
        ' before the save under the original name.
        If oTalveRex.IsPrecedent AndAlso oTalveRex.Origin = "Existing" Then
            removeListObjects = ClearCustomXMLAndContentControls(oTalveRex)
        End If

        ' The XML document format is used when the target extension is .docx; otherwise
        ' WordSaveFormat.None is passed.
        If fileExtension = LCase(".DOCX") Then
            WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oTalveRex.SavedCopyFile.FullName, WordSaveFormat.wdFormatXMLDocument)
        Else
            WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, oTalveRex.SavedCopyFile.FullName, WordSaveFormat.None)
        End If
        If updateStatusbarText Then
            StatusBarText = ReturnEnumDescription(WordAutomationAction.SaveDocumentVersion)
            System.Threading.Thread.Sleep(500)
        End If
        If oTalveRex.IsPrecedent AndAlso oTalveRex.Origin = "Existing" Then
            RestoreCustomXML(oTalveRex, removeListObjects)
        End If

        ' Saving back under the original base name releases the GUID-named copy from Word, so
        ' RemoveWordApp can open it afterwards.
        If fileExtension = LCase(".DOCX") Then
            sTempFile = New FileInfo(CombinePath(sTempFile.Directory.FullName, Path.GetFileNameWithoutExtension(sTempFile.FullName) & fileExtension))
            WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, sTempFile.FullName, WordSaveFormat.wdFormatXMLDocument)
        Else
            WordUpdateDocument.DocumentSaveAs(oTalveRex.WordDocument, sTempFile.FullName, WordSaveFormat.None)
        End If

        If updateStatusbarText Then
            StatusBarText = ReturnEnumDescription(WordAutomationAction.SaveDocumentVersion)
            System.Threading.Thread.Sleep(500)
        End If

        sTempFile = Nothing
    End Sub

    ''' <summary>
    ''' Custom XML is cleared first and its originals returned keyed by namespace; content controls
    ''' in the body and then in shapes are emptied after it. Only the XML originals are returned.
    ''' </summary>
    Private Function ClearCustomXMLAndContentControls(ByVal oTalveRex As TalveRexument) As Dictionary(Of String, String)
        Dim removeListObjects = ClearCustomXml(oTalveRex)
        ClearContentControls(oTalveRex)
        ClearContentControlsInShapes(oTalveRex)

        Return removeListObjects
    End Function

    ''' <summary>
    ''' Returns the dictionary filled by the two helpers; each adds its own namespace key at most
    ''' once, only when a matching part exists.
    ''' </summary>
    Private Function ClearCustomXml(oTalveRex As TalveRexument) As Object
        Dim originalXMLs As New Dictionary(Of String, String)
        Dim customXmlParts As Microsoft.Office.Core.CustomXMLParts = oTalveRex.WordDocument.CustomXMLParts
        ClearDocumentFieldsCustomXml(originalXMLs, customXmlParts)
        ClearConditionalFieldsCustomXml(originalXMLs, customXmlParts)

        Return originalXMLs
    End Function

    ''' <summary>
    ''' Only the first part with the namespace is cleaned (COM collections start at 1). The original
    ''' XML is saved, every RawValue attribute value is emptied, and the part is replaced by a new
    ''' one holding the cleaned XML. No matching part leaves everything unchanged.
    ''' </summary>
    Private Sub ClearDocumentFieldsCustomXml(ByRef lOriginalXMLs As Dictionary(Of String, String), ByRef customXmlParts As Microsoft.Office.Core.CustomXMLParts)
        Dim selectedItems = customXmlParts.SelectByNamespace(LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART)
        If selectedItems.Count > 0 Then
            Dim item As Microsoft.Office.Core.CustomXMLPart = selectedItems(1)
            lOriginalXMLs.Add(LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART, item.XML)
            ' The lookbehind and lookahead keep the attribute name and quotes, and the lazy match
            ' stops at the first closing quote, so RawValue="Smith" becomes RawValue=""; (.|\n)
            ' lets a value span lines.
            Dim cleanContent = Regex.Replace(item.XML, "(?<=RawValue="")((.|\n)*?)(?="")", "")
            item.Delete()
            customXmlParts.Add(cleanContent)
        End If
    End Sub

    ''' <summary>
    ''' Cleans the first conditional-fields part: each expression's Value holds flat OPC text used
    ''' directly, while DefaultValue and each ConditionalValue's Value hold Base64 text that is
    ''' decoded, stripped of content-control text and encoded again. The namespace is read from each
    ''' expression element, and the part is replaced by a new one built from the edited XML.
    ''' </summary>
    Private Sub ClearConditionalFieldsCustomXml(ByRef lOriginalXMLs As Dictionary(Of String, String), ByRef customXmlParts As Microsoft.Office.Core.CustomXMLParts)
        Dim selectedItems = customXmlParts.SelectByNamespace(LEAP_CONDITIONAL_FIELDS_CUSTOMXMLPART)
        If selectedItems.Count > 0 Then
            Dim item As Microsoft.Office.Core.CustomXMLPart = selectedItems(1)
            lOriginalXMLs.Add(LEAP_CONDITIONAL_FIELDS_CUSTOMXMLPART, item.XML)
            Dim valuexml = XElement.Parse(item.XML)
            For Each expression As XElement In valuexml.Elements
                Dim ns = expression.GetDefaultNamespace()
                Dim valueNode = expression.Element(ns + "Value")
                ' The null-conditional call skips a missing Value node.
                valueNode?.SetValue(RemoveContentControlTextNodes(valueNode.Value))
                Dim defaultValueNode = expression.Element(ns + "DefaultValue")
                defaultValueNode?.SetValue(RemoveContentControlTextNodes(defaultValueNode.Value.Base64Decode()).Base64Encode())
                Dim conditionalValueFields = expression.Element(ns + "ConditionalValues").Elements(ns + "ConditionalValue")
                For Each vs In conditionalValueFields
                    Dim conditionalValueNode = vs.Element(ns + "Value")
                    conditionalValueNode?.SetValue(RemoveContentControlTextNodes(conditionalValueNode.Value.Base64Decode()).Base64Encode())
                Next
            Next
            Dim cleanContent = valuexml.ToString()
            item.Delete()
            customXmlParts.Add(cleanContent)
        End If
    End Sub

    ''' <summary>
    ''' Loads a flat OPC string as a package, deletes every Text element inside any content control
    ''' in the body, and returns the package as flat OPC again. Runs and control properties stay;
    ''' only the text goes, so a control showing "Smith" keeps its structure but shows nothing.
    ''' </summary>
    Private Function RemoveContentControlTextNodes(ByVal valueXML As String) As String
        Dim doc As WordprocessingDocument = WordprocessingDocument.FromFlatOpcString(valueXML)
        For Each sdt As DocumentFormat.OpenXml.Wordprocessing.SdtElement In doc.MainDocumentPart.Document.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.SdtElement)
            For Each text As DocumentFormat.OpenXml.Wordprocessing.Text In sdt.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)()
                text.Remove()
            Next
        Next
        Return doc.ToFlatOpcString()
    End Function


    ''' <summary>
    ''' Empties bound controls in the document's ContentControls collection; controls inside shapes
    ''' are handled by ClearContentControlsInShapes.
    ''' </summary>
    Private Sub ClearContentControls(oTalveRex As TalveRexument)
        For Each oContentCtrl As ContentControl In oTalveRex.WordDocument.ContentControls
            ClearContentControlValue(oContentCtrl)
        Next
    End Sub

    ''' <summary>
    ''' Only shapes whose text frame has text are searched.
    ''' </summary>
    Private Sub ClearContentControlsInShapes(oTalveRex As TalveRexument)
        For Each shape As W.Shape In oTalveRex.WordDocument.Shapes
            If shape.TextFrame.HasText Then
                For Each contentCtrl As ContentControl In shape.TextFrame.TextRange.ContentControls
                    ClearContentControlValue(contentCtrl)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each saved namespace, removes the first part with that namespace, the cleaned copy, and
    ''' adds the original XML as a new part. An empty dictionary changes nothing.
    ''' </summary>
    Private Sub RestoreCustomXML(ByVal oTalveRex As TalveRexument, dOriginalXMLs As Dictionary(Of String, String))
        For Each kv As KeyValuePair(Of String, String) In dOriginalXMLs
            Dim selection = oTalveRex.WordDocument.CustomXMLParts.SelectByNamespace(kv.Key)
            If selection IsNot Nothing Then
                Dim item = selection.Item(1)
                If item IsNot Nothing Then
                    item.Delete()
                End If
            End If
            oTalveRex.WordDocument.CustomXMLParts.Add(kv.Value)
        Next
    End Sub

    ''' <summary>
    ''' Only controls whose XML mapping points at AlbeRel data are cleared: a picture control loses
    ''' its first inline shape, a check box is unchecked, and any other type has its text emptied.
    ''' </summary>
    Private Sub ClearContentControlValue(ByVal contentCtrl As ContentControl)
        If IsBoundToAlbeRel(contentCtrl) Then
            Select Case contentCtrl.Type
                Case WdContentControlType.wdContentControlPicture
                    contentCtrl.Range.InlineShapes(1).Delete()
                Case WdContentControlType.wdContentControlCheckBox
                    contentCtrl.Checked = False
                Case Else
                    contentCtrl.Range.Text = ""
            End Select
        End If
    End Sub

    Private Function IsBoundToAlbeRel(cc As ContentControl) As Boolean
        ' XMLMapping being Nothing gives a Nothing flag, which counts as False. The result is True
        ' only for mapped controls whose XPath contains "AlbeRel".
        Dim bindingMapped = cc.XMLMapping?.IsMapped
        Return If(Not bindingMapped,
                  False,
                  If(cc.XMLMapping.XPath.Contains("AlbeRel"), bindingMapped, False))
    End Function

    ''' <summary>
    ''' Compares the Normal template's AutoText entry count with the count held on the wrapper,
    ''' filling that count first if it is Nothing. Example: 12 stored and 13 now saves the template
    ''' and marks it saved. Errors inside the Try are only logged; the first count is read before
    ''' the Try, so a failure there reaches WordAutoSaveDocument's Catch.
    ''' </summary>
    Private Sub SaveAutoTextEntries(oTalveRex As TalveRexument)
        Dim AutotextCount As Integer = WordApplication.NormalTemplate.AutoTextEntries.Count

        Try
            If oTalveRex.AutoTextEntries Is Nothing Then oTalveRex.CountAutoTextEntries()
            If AutotextCount <> oTalveRex.AutoTextEntries Then
                WordApplication.NormalTemplate.Save()
                WordApplication.NormalTemplate.Saved = True
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Sets ReadingLayoutActualView on every open document in reading view, not only the wrapper's
    ''' document; errors are logged and shown.
    ''' </summary>
    Public Sub AllowReadingLayoutEditing(ByVal oTalveRex As TalveRexument,
                                         ByVal allowEditing As Boolean)
        ' set Read-Only Document to normal view
        Try
            For Each oWordDoc As Document In WordApplication.Documents
                If oWordDoc.ActiveWindow.View.Type = WdViewType.wdReadingView Then
                    oWordDoc.ActiveWindow.View.ReadingLayoutActualView = allowEditing
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    ''' <summary>
    ''' True means the caller must stop. A deleted document or one in view mode shows a message and
    ''' returns True; an exception is logged, shown and also returns True.
    ''' </summary>
    Public Function ExitConditionONE(ByVal oTalveRex As TalveRexument) As Boolean
        ExitConditionONE = True
        Try
            Select Case oTalveRex.LockType
                Case WordLockTypes.DeletedDocument
                    MsgBox("This document has been deleted", _
                           MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, _
                           AutomationSettings.ApplicationName)
                Case WordLockTypes.ViewDocument
                    MsgBox("This document is in view mode", _
                           MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, _
                           AutomationSettings.ApplicationName)
                Case Else
                    ExitConditionONE = False
            End Select
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' Checks ExitConditionONE first, which shows its own message; if that does not block, a
    ''' document locked for editing is blocked with a protection message. Any other lock type
    ''' returns False.
    ''' </summary>
    Public Function ExitConditionTWO(ByVal oTalveRex As TalveRexument) As Boolean
        ExitConditionTWO = True
        Try
            If ExitConditionONE(oTalveRex) Then Exit Try

            Select Case oTalveRex.LockType
                Case WordLockTypes.LockedForEditing
                    MsgBox("This document is protected",
                           MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information,
                           AutomationSettings.ApplicationName)
                Case Else
                    ExitConditionTWO = False
            End Select
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' Blocks only view-mode documents; unlike ExitConditionONE, deleted documents are not blocked
    ''' here.
    ''' </summary>
    Public Function ExitConditionTHREE(ByVal oTalveRex As TalveRexument) As Boolean
        ExitConditionTHREE = True
        Try
            Select Case oTalveRex.LockType
                Case WordLockTypes.ViewDocument
                    MsgBox("This document is in view mode",
                           MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information,
                           AutomationSettings.ApplicationName)
                Case Else
                    ExitConditionTHREE = False
            End Select
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' True means the action should not go ahead: no field or more than one field in the selection
    ''' shows a message. False is returned only when exactly one field is selected; an exception
    ''' leaves True.
    ''' </summary>
    Public Function ValidateFormatFieldInsertionPoint() As Boolean
        ValidateFormatFieldInsertionPoint = True
        Try
            If WordApplication.Selection.Fields.Count = 0 Then
                MsgBox("There are no fields selected",
                       MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information,
                       PublicInformation.ApplicationName)
                Exit Try
            End If
            If WordApplication.Selection.Fields.Count > 1 Then
                MsgBox("You can only format one field at a time",
                       MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information,
                       PublicInformation.ApplicationName)
                Exit Try
            End If

            ValidateFormatFieldInsertionPoint = False

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Function

    Private Function GetSelectedMergeField(wordDocument As Document)
        For Each story As Range In wordDocument.StoryRanges
            Do
                Try
                    For Each field As Field In story.Fields
                        Select Case field.Type
                            Case WdFieldType.wdFieldMergeField
                        End Select
                    Next
                Catch e As COMException
                    _logger.Error(e, Nothing)
                End Try
                story = story.NextStoryRange
            Loop While Not (story Is Nothing)
        Next
    End Function

    ''' <summary>
    ''' Picks the content control to format from the selection, returning Nothing after a message
    ''' when none is selected or the choice is ambiguous. Two controls are accepted only when the
    ''' second is nested directly inside the first, and then the inner one is returned. A control
    ''' whose title starts with "LEAPConditionalField" or whose tag is "formtextbox" is rejected
    ''' with Nothing. Errors are logged and shown and give Nothing.
    ''' </summary>
    Public Function GetFormatContentControlSelection(ByVal oTalveRex As TalveRexument) As ContentControl
        GetFormatContentControlSelection = Nothing
        Try
            Dim oContentControls As List(Of ContentControl) = GetSelectedContentControls(oTalveRex)

            If oContentControls.Count > 0 Then
                If oContentControls.Count = 1 Then
                    GetFormatContentControlSelection = oContentControls(0)
                Else
                    If oContentControls.Count = 2 Then
                        If Not oContentControls(1).ParentContentControl Is Nothing AndAlso oContentControls(1).ParentContentControl.ID = oContentControls(0).ID Then
                            GetFormatContentControlSelection = oContentControls(1)
                        Else
                            MsgBox("You can only format one content control at a time", _
                                   MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, _
                                   PublicInformation.ApplicationName)
                            Exit Try
                        End If
                    Else
                        MsgBox("You can only format one content control at a time", _
                               MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, _
                               PublicInformation.ApplicationName)
                        Exit Try
                    End If
                End If
            Else
                MsgBox("There is no content control selected", MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, PublicInformation.ApplicationName)
                Exit Try
            End If

            If GetFormatContentControlSelection IsNot Nothing Then
                If GetFormatContentControlSelection.Title.StartsWith("LEAPConditionalField") Then
                    MsgBox("Cannot format Conditional Fields.", MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, PublicInformation.ApplicationName)
                    GetFormatContentControlSelection = Nothing
                    Exit Try
                ElseIf GetFormatContentControlSelection.Tag = "formtextbox" Then
                    MsgBox("Cannot format Unbound Fields.", MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, PublicInformation.ApplicationName)
                    GetFormatContentControlSelection = Nothing
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' iStartPosition holds the selection length. A collapsed selection returns controls that
    ''' contain the insertion point; otherwise it returns controls lying wholly inside the
    ''' selection. Repeating sections are left out. Example: a control spanning 40 to 60 is found
    ''' with the cursor at 50 or with 30 to 70 selected, but not with 45 to 55 selected.
    ''' </summary>
    Private Function GetSelectedContentControls(ByVal oTalveRex As TalveRexument) As List(Of ContentControl)
        Dim iStartPosition As Integer = WordApplication.Selection.Range.End - WordApplication.Selection.Range.Start

        Dim allContentControls = GetContentControls(oTalveRex.WordDocument)

        If iStartPosition = 0 Then
            Return allContentControls.Where(Function(cc1) cc1.Type <> WdContentControlType.wdContentControlRepeatingSection).Where(Function(cc1) WordApplication.Selection.Range.InRange(cc1.Range)).Select(Function(cc1) cc1).ToList()
        Else
            Return allContentControls.Where(Function(cc1) cc1.Type <> WdContentControlType.wdContentControlRepeatingSection).Where(Function(cc1) cc1.Range.InRange(WordApplication.Selection.Range)).Select(Function(cc1) cc1).ToList()
        End If

    End Function

    ''' <summary>
    ''' Collects content controls from every story, following each story's NextStoryRange chain. A
    ''' COM error while reading one story is logged and that story is skipped; a Nothing document
    ''' throws ArgumentNullException.
    ''' </summary>
    Public Function GetContentControls(ByVal wordDocument As Document) As List(Of ContentControl)
        If wordDocument Is Nothing Then Throw New ArgumentNullException("wordDocument")
        Dim allContentControls As New List(Of ContentControl)

        ' StoryRanges yields one range per story type; linked ranges of the same type, such as
        ' further headers, are reached only through NextStoryRange.
        For Each sr As Range In wordDocument.StoryRanges
            Do
                Try
                    For Each con As ContentControl In sr.ContentControls
                        allContentControls.Add(con)
                    Next
                Catch e As COMException
                    _logger.Error(e, Nothing)
                End Try
                sr = sr.NextStoryRange
            Loop While Not sr Is Nothing
        Next

        Return allContentControls
    End Function

    ''' <summary>
    ''' Applies data stored on the wrapper to a new document. Document variables from
    ''' NonTalveRexumentVariables are added only when missing, so existing ones keep their values.
    ''' Each entry in CustomXmlParts maps a namespace to Base64 XML: template data and document data
    ''' parts overwrite the stored part, other parts are merged into it. The temp data is cleared in
    ''' the Finally whatever happens, so it is applied once.
    ''' </summary>
    Public Sub InsertPreviousVariablesIntoDocument(oTalveRex As TalveRexument)
        Try
            ' This is where we add new values as document variables and custom xml to new document
            Dim applyContainerTempData As JObject = oTalveRex.ApplyContainerTempData
            ' A missing section key gives Nothing here and .Type throws; that exception, like one
            ' from an unknown namespace, is logged and shown and stops the remaining work.
            If applyContainerTempData("NonTalveRexumentVariables").Type <> JTokenType.Null Then
                Dim docVariables As Dictionary(Of String, String) = applyContainerTempData("NonTalveRexumentVariables").ToObject(Of Dictionary(Of String, String))()
                For Each documentVariable As Object In docVariables
                    If DocumentVariableExists(oTalveRex.WordDocument, documentVariable.Key) = False Then
                        SetDocumentVariable(oTalveRex.WordDocument, documentVariable.Key, documentVariable.Value)
                    End If
                Next
            End If

            If applyContainerTempData("CustomXmlParts").Type <> JTokenType.Null Then
                Dim documentStore As New WordDocumentDataStore(oTalveRex.WordDocument)
                Dim customXmlParts As Dictionary(Of String, String) = applyContainerTempData("CustomXmlParts").ToObject(Of Dictionary(Of String, String))()
                For Each kvp In customXmlParts

                    Dim ns As String = kvp.Key
                    Dim config = GetCustomXmlConfig(ns)
                    Dim xml As String = kvp.Value.Base64Decode()

                    If IsOverwriteCustomXml(ns) Then
                        documentStore.Save(config, xml, False, Nothing)
                    Else
                        Dim newElement As XElement = XElement.Parse(xml)
                        documentStore.CombineCustomXml(config, newElement)
                    End If
                Next
            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        Finally
            oTalveRex.ApplyContainerTempData = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Converts the stored JSON to a string dictionary and passes it to the service's
    ''' ReplaceBookmarkContents; Nothing data is skipped, and the data is cleared in the Finally so
    ''' it is used once.
    ''' </summary>
    Public Sub ReplaceBookmarkContents(oTalveRex As TalveRexument)
        Try
            Dim applyContainerBookmarkContentData As JObject = oTalveRex.ApplyContainerBookmarkContentData
            If applyContainerBookmarkContentData IsNot Nothing Then
                Dim contentData As Dictionary(Of String, String) = applyContainerBookmarkContentData.ToObject(Of Dictionary(Of String, String))
                Dim wordDocument As Document = oTalveRex.WordDocument
                ServiceLocator.Resolve(Of IApplyContainerService).ReplaceBookmarkContents(wordDocument, contentData)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        Finally
            oTalveRex.ApplyContainerBookmarkContentData = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only these two namespaces replace the stored part; all others are merged through
    ''' CombineCustomXml.
    ''' </summary>
    Private Function IsOverwriteCustomXml(ns As String) As Boolean
        Return ns = LeapTemplateDataConfig.XmlNameSpace OrElse ns = TalveRexumentDataConfig.XmlNameSpace
    End Function

    ''' <summary>
    ''' Maps a namespace to its config object; an unknown namespace throws ApplicationException,
    ''' which stops InsertPreviousVariablesIntoDocument's loop.
    ''' </summary>
    Private Function GetCustomXmlConfig(ns As String) As XmlConfig
        Select Case ns
            Case AlbeRelsConfig.XmlNameSpace
                Return AlbeRelsConfig
            Case LeapTableFieldsConfig.XmlNameSpace
                Return LeapTableFieldsConfig
            Case LeapAsksConfig.XmlNameSpace
                Return LeapAsksConfig
            Case LeapFunctionsConfig.XmlNameSpace
                Return LeapFunctionsConfig
            Case LeapConditionalFieldsConfig.XmlNameSpace
                Return LeapConditionalFieldsConfig
            Case LeapTemplateDataConfig.XmlNameSpace
                Return LeapTemplateDataConfig
            Case LeapSignatureConfig.XmlNameSpace
                Return LeapSignatureConfig
            Case TalveRexumentDataConfig.XmlNameSpace
                Return TalveRexumentDataConfig
            Case LeapWordCustomPartConfig.XmlNameSpace
                Return LeapWordCustomPartConfig
            Case Else
                Throw New ApplicationException("Unknown custom xml part")
        End Select
    End Function

    ''' <summary>
    ''' Calling function will run in Backup mode so catch and log exceptions but don't let them terminate the process
    ''' </summary>
    ''' <param name="oTalveRex"></param>
    ''' <returns></returns>
    Public Function ReadApplyContainerDataFile(ByVal oTalveRex As TalveRexument, jsonFile As String) As JObject
        ' The file name is the CDEUser folder plus CodeUnique joined directly to jsonFile, so
        ' jsonFile must carry any separator and extension. Example: CodeUnique "ABC" and jsonFile
        ' "_data.json" give "ABC_data.json". The file is parsed before it is queued for deletion;
        ' a missing file throws ApplicationException and a parse error propagates.
        Dim myDeletetor As New Deletetor
        Dim templateDataFilename As String = CombinePath(DirectoryPaths.CDEUser.FullName, oTalveRex.CodeUnique & jsonFile)
        If File.Exists(templateDataFilename) Then
            Dim templateData = JObject.Parse(File.ReadAllText(templateDataFilename))
            myDeletetor.AddFile(templateDataFilename)
            myDeletetor.Start()
            Return templateData
        Else
            Throw New ApplicationException("Cannot find Apply Container json data file")
        End If
    End Function

    ''' <summary>
    ''' Failures to activate Word are ignored.
    ''' </summary>
    Public Sub ActivateApplication()
        On Error Resume Next
        WordApplication.Activate()
    End Sub

    ''' <summary>
    ''' Writes "True" or "False" to ResponseDocumentCompliance.txt in the CDEUser folder; write
    ''' errors are only logged.
    ''' </summary>
    Public Sub WriteDocumentComplianceResponse(ByVal bOperationSucceeded As Boolean)
        Try
            FileSystem.WriteTextFile(CombinePath(DirectoryPaths.CDEUser.FullName, "ResponseDocumentCompliance.txt"), _
                                     bOperationSucceeded.ToString, _
                                     False)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string unless the trimmed code starts with MERGEFIELD in any letter case.
    ''' </summary>
    Public Function ParseMergefieldForFieldname(ByVal sCode As String) As String
        Dim oStartStringDilimiters As Collection
        Dim oEndStringDilimiters As Collection
        Dim lDelimiterLocation As Long
        Dim lLen As Long
        Dim lLoop2 As Long
        Dim sAsciiCharReference As String

        ParseMergefieldForFieldname = ""

        Try
            oStartStringDilimiters = New Collection
            oEndStringDilimiters = New Collection
            sAsciiCharReference = " """
            sCode = Trim(sCode)

            If UCase(sCode).StartsWith("MERGEFIELD") Then
                ' IndexOf is zero-based while Left counts characters, so Left(sCode, lLen - 1)
                ' also drops the character just before the backslash, normally the separating
                ' space. Example: in "MERGEFIELD Client \* Upper" the backslash is at index 18 and
                ' Left keeps the 17 characters "MERGEFIELD Client".
                lLen = sCode.IndexOf("\")
                If lLen > 0 Then
                    Dim unused = Mid(sCode, lLen)
                    sCode = Left(sCode, lLen - 1)
                End If


                ' Records the 1-based position of every space in one collection and every double
                ' quote in the other. Example: for 'MERGEFIELD "Client Name"' the quotes are at 12
                ' and 24, so Mid from 13 for 24 - 12 - 1 = 11 characters gives "Client Name".
                For lLoop2 = 1 To Len(sAsciiCharReference)
                    lDelimiterLocation = 0
                    Do
                        lDelimiterLocation = InStr(lDelimiterLocation + 1, sCode, Mid(sAsciiCharReference, lLoop2, 1), vbBinaryCompare)
                        If lDelimiterLocation = 0 Then Exit Do

                        Select Case Mid(sAsciiCharReference, lLoop2, 1)
                            Case " "
                                oStartStringDilimiters.Add(lDelimiterLocation)
                            Case """"
                                oEndStringDilimiters.Add(lDelimiterLocation)
                        End Select
                    Loop
                Next

                ' A quoted name wins over an unquoted one. 'MERGEFIELD "Client Name"' gives
                ' "Client Name", and 'MERGEFIELD Client \* Upper' gives "Client". A single
                ' unmatched quote makes the second index throw, and the error is rethrown as
                ' BrilaTroException.
                If oEndStringDilimiters.Count / 2 > 0 Then
                    ParseMergefieldForFieldname = Trim(Mid(sCode, oEndStringDilimiters(1) + 1, oEndStringDilimiters(2) - oEndStringDilimiters(1) - 1))
                ElseIf oStartStringDilimiters.Count >= 1 Then
                    ParseMergefieldForFieldname = Trim(Mid(sCode, oStartStringDilimiters(1)))
                End If
            End If

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Linear search of DocumentCollection comparing InternalGUID's string form exactly with sGUID;
    ''' Nothing or empty input, or no match, returns Nothing, and Nothing entries are skipped.
    ''' </summary>
    Public Function GetDocumentFromCollection(ByVal sGUID As String) As TalveRexument
        Dim oFoundDoc As TalveRexument = Nothing
        Dim oTemp As TalveRexument

        If String.IsNullOrEmpty(sGUID) Then Return oFoundDoc

        For Each oTemp In DocumentCollection
            If IsNothing(oTemp) OrElse IsNothing(oTemp.InternalGUID) Then Continue For
            If oTemp.InternalGUID.ToString = sGUID Then
                oFoundDoc = oTemp
                Exit For
            End If
        Next

        Return oFoundDoc
    End Function

    ''' <summary>
    ''' MoreInformationRequired leaves cursor and screen state untouched and only changes the status
    ''' text; any other result restores the default cursor, turns screen updating on and refreshes.
    ''' In both cases the action in progress is set back to None.
    ''' </summary>
    Friend Sub SetWordToReady(ByVal oFunctionResult As LEAPFunctionResult)
        If oFunctionResult <> LEAPFunctionResult.MoreInformationRequired Then
            Cursor.Current = Cursors.Default
            With WordApplication
                .ScreenUpdating = True
                .ScreenRefresh()
            End With
            StatusBarText = "Document Ready"
        Else
            StatusBarText = "Requesting additional information"
        End If
        WordActions.ActionInProgress(True) = WordActions.WordAutomationAction.None
    End Sub

    'This procedure will append the fieldnames that have NOT been output to the datasource
    'of this document a temporary datasource will be created this will take the form of:
    '"LEAPUtilityField1" and "LEAPUtilityField2" with their corresponding LEAPMissingField data. to
    'rectify the "Must be an open field with result" problem in Word's MailMerge utility.
    Friend Sub CreateDataSourceFile(ByVal sPathToFile As String,
                                    ByRef oWordDocument As Object)

        Dim oStory As Object
        Dim oField As Object
        Dim oDorvoVioField As DorvoVio.LEAPMergeField = Nothing
        Dim sMergeFieldName As String = String.Empty
        Dim sFieldResult As String = String.Empty
        Dim oDorvoVio As DorvoVio = New DorvoVio(sPathToFile)

        ' Two utility fields, each with the single value "**Missing Field**", are added before any
        ' document field.
        For iCounter As Integer = 1 To 2
            oDorvoVioField = New DorvoVio.LEAPMergeField
            oDorvoVioField.FieldName = "LEAPUtilityField" & iCounter
            oDorvoVioField.FieldValues.Add("**Missing Field**")
            oDorvoVio.Fields.Add(oDorvoVioField)
        Next

        ' Walks each entry of StoryRanges without following NextStoryRange, so only the first
        ' range of each story type is read; the field objects are used late-bound.
        For Each oStory In oWordDocument.StoryRanges
            For Each oField In oStory.Fields
                If oField.Type = WordFieldTypes.wdFieldMergeField Then
                    oDorvoVioField = New DorvoVio.LEAPMergeField
                    If oField.Code.Text IsNot Nothing Then
                        sMergeFieldName = oField.Code.Text.ToString.Trim
                        sFieldResult = String.Empty

                        Dim AsciiCharReference As String = "/\"
                        ' The prefix check includes the trailing space and ignores case. Example:
                        ' "MergeField Client \* Upper" loses the prefix to give "Client \* Upper"
                        ' and is cut at the backslash to "Client"; a "/" cuts the same way.
                        If sMergeFieldName.StartsWith("MergeField ", StringComparison.CurrentCultureIgnoreCase) Then
                            sMergeFieldName = sMergeFieldName.Substring(Len("MergeField ")).Trim
                        End If

                        'strip out merge field switches
                        For Each tmpChar As Char In AsciiCharReference.ToCharArray
                            If sMergeFieldName.Contains(CStr(tmpChar)) Then
                                sMergeFieldName = sMergeFieldName.Substring(0, sMergeFieldName.IndexOf(tmpChar)).Trim
                            End If
                        Next

                        ' The field's current result text becomes its single value, or an empty
                        ' string when Result.Text is Nothing.
                        If Not IsNothing(oField.Result.Text) Then
                            sFieldResult = oField.Result.Text.ToString
                        End If

                        ' Add the field to merge file 
                        oDorvoVioField.FieldName = sMergeFieldName
                        oDorvoVioField.FieldValues.Add(sFieldResult)

                        ' When a name repeats, only its first occurrence is added, carrying the
                        ' first result.
                        If oDorvoVio.ContainsField(sMergeFieldName) = -1 Then
                            _logger.Debug("Adding Field to Imported Document Mergefile: " & sMergeFieldName & ": " & sFieldResult)
                            oDorvoVio.Fields.Add(oDorvoVioField)
                        End If
                    End If
                End If
            Next
        Next

        _logger.Debug("Saving Datasource: " & sPathToFile)
        oDorvoVio.Save(True)
    End Sub

    'This procedure will show a message naming the action that is already in progress
    Friend Sub ShowActionInProgressMessage(ByVal oWhatAreTheyTryingToDo As WordAutomationAction)
        ' Shows the enum member's name as the message text, with default message-box style and
        ' title.
        MsgBox(oWhatAreTheyTryingToDo.ToString)
    End Sub

    'Show ScreenUpdating and Document before update
    Public Function PerformWindowChanges(ByRef oTalveRex As TalveRexument, ByVal oXMLFile As XElement) As LEAPFunctionResult

        ' Records the foreground window handle on the wrapper, leaves preview and reading modes,
        ' and turns off style updating on open and paper-size mapping. The preview and reading
        ' checks look at all documents, but only the active window's view is changed. Success is
        ' returned only after screen updating is turned back on; an exception is logged and shown
        ' and returns Failure.
        PerformWindowChanges = LEAPFunctionResult.Failure

        Try
            WordApplication.ScreenUpdating = False
            oTalveRex.WindowHandle = WindowsAPI.GetForegroundWindow

            If WordUpdateDocument.AnyDocumentInPreviewMode Then
                WordApplication.ActiveWindow.View.Type = WordViewType.wdNormalView
            End If
            If WordUpdateDocument.AnyDocumentInReadMode Then
                WordApplication.ActiveWindow.View.Type = WordViewType.wdPrintView
                WordApplication.ActiveWindow.View.ReadingLayout = False
            End If

            oTalveRex.WordDocument.UpdateStylesOnOpen = False
            WordApplication.Options.MapPaperSize = False

            WordApplication.ScreenUpdating = True
            PerformWindowChanges = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns the input unless it is Nothing or empty, in which case the one-character string
    ''' ChrW(&amp;H200B) is returned, so the result is never empty; whitespace-only input is
    ''' returned unchanged.
    ''' </summary>
    Public Function VerifyStringValue(ByVal sValue As String) As String
        Dim sNewValue As String
        sNewValue = sValue

        If String.IsNullOrEmpty(sNewValue) Then
            sNewValue = ChrW(&H200B)
        End If

        Return sNewValue
    End Function

End Module
End Namespace
