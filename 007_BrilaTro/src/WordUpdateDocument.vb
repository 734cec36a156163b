Option Strict On
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports Newtonsoft.Json.Linq
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports ElriZa.Services.Utils.ErrorHandlerUtils
Imports BrilaTro.OfficeApplications.Word

Public Module WordUpdateDocument
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordUpdateDocument")
    Private DocumentApiUrl As String = String.Empty
    Public Const DEFAULT_FILE_ID_CLIENT As String = "3;1"

    ''' <summary>
    ''' Builds one JSON object per field, in list order. Order must convert to an integer,
    ''' because CInt throws on text such as "" or "a1".
    ''' </summary>
    Private Function CreateFieldsArrayString(listMergeFields As List(Of MergeField)) As JArray
        Dim arrayMergeFields As New JArray


        For Each dataField As MergeField In listMergeFields
            Dim objectMergeField As New JObject

            objectMergeField.Add("tableId", dataField.TableId)
            objectMergeField.Add("fileOrder", CInt(dataField.Order))
            objectMergeField.Add("fieldId", dataField.FieldId)

            arrayMergeFields.Add(objectMergeField)
        Next

        Return arrayMergeFields
    End Function

    Public Class MergeField
        Public Property Name As String
        Public Property FieldId As String
        Public Property TableId As String
        Public Property Order As String
        Public Property JSPath As String
        Public Property Value As String

        ''' <summary>
        ''' For example, TableId "3", FieldId "12" and Order "2" give "3:12:2:1".
        ''' </summary>
        Public Function GetFieldString() As String
            Return Me.TableId & ":" & Me.FieldId & ":" & Me.Order & ":1"
        End Function
    End Class

    ''' <summary>
    ''' Writes a two-row, tab-separated file with each cell in double quotes. Returns the
    ''' written path, or Nothing after the error dialog.
    ''' </summary>
    Public Function SetDocumentDataSource(mergeFileList As List(Of MergeField), pathOfSavedDocument As String, Optional mergeFilePath As String = "") As String
        Dim savedFilepath As String = Nothing
        Try
            Dim newMergeFilePath As String
            If mergeFilePath = String.Empty Then
                ' pathOfSavedDocument is taken as a folder, and the GUID keeps each new file
                ' name unique.
                newMergeFilePath = pathOfSavedDocument & "\" & Guid.NewGuid.ToString & ".dat"
            Else
                newMergeFilePath = mergeFilePath
            End If

            _logger.Debug("Attempting to create a new datasource for this document (from API).")

            ' With fields A and B holding x and y, the file reads "LEAPUtilityField1" tab "A"
            ' tab "B", then CRLF, then "**Missing Field**" tab "x" tab "y".
            Dim mergeFileString As String = """LEAPUtilityField1"""

            For Each dataField In mergeFileList
                mergeFileString = mergeFileString & vbTab & """" & EscapeDataSourceCell(dataField.Name) & """"
            Next

            _logger.Debug($"LEAPUtilityField1 level of datasource complete - datasource text (not complete) = {mergeFileString}")

            mergeFileString = mergeFileString & vbCrLf & """**Missing Field**"""

            For Each dataField In mergeFileList
                ' A field whose Value is Nothing throws here, so no file is written.
                mergeFileString = mergeFileString & vbTab & """" & EscapeDataSourceCell(dataField.Value.ToString) & """"
            Next
            _logger.Debug($"**Missing Field** level of datasource complete - datasource text = {mergeFileString}")
            _logger.Debug($"Saving new datasource file to the following location: {newMergeFilePath}")
            System.IO.File.WriteAllText(newMergeFilePath, mergeFileString)
            _logger.Debug($"Datasource file saved - path: {newMergeFilePath}")

            savedFilepath = newMergeFilePath
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return savedFilepath
    End Function

    ''' <summary>
    ''' Doubles quotes, as DorvoVio.Save does, so the text stays inside one quoted cell; tabs and
    ''' line breaks inside the quotes belong to the cell.
    ''' </summary>
    Private Function EscapeDataSourceCell(cell As String) As String
        Return If(cell, "").Replace("""", """""")
    End Function

    Private Function FixMergeFieldValue(value As String) As String
        If value Is Nothing Then
            value = ""
        End If
        ' These checks compare the whole value before quotes are stripped, so a quoted "null"
        ' survives as the text null.
        If value = "null" Then
            value = ""
        End If
        If value = "false" Then
            value = ""
        End If
        If value.StartsWith("ERROR:") Then
            value = ""
        End If
        ' Removes one leading and one trailing quote, then turns literal two-character escapes
        ' into real characters. A vertical tab is Word's manual line break.
        value = Regex.Replace(value, "^""|""$", "")
        value = value.Replace("\""", """")
        value = value.Replace("\r", vbCr)
        value = value.Replace("\n", vbLf)
        value = value.Replace("\u000b", vbVerticalTab)
        Return value
    End Function

#Region "Open, update and save requests"

    Private ReadOnly Property WordApp As Microsoft.Office.Interop.Word.Application
        Get
            Return CType(OfficeApplications.Word.Word.WordApplication, Microsoft.Office.Interop.Word.Application)
        End Get
    End Property

    Private Function DocumentOf(oTalveRex As TalveRexument) As Microsoft.Office.Interop.Word.Document
        Return CType(oTalveRex.WordDocument, Microsoft.Office.Interop.Word.Document)
    End Function

    ''' <summary>
    ''' The document of the request (Document_Path) and its merge file (Merge_File_Path, where given)
    ''' must be on disk and completely written before Word opens them.
    ''' </summary>
    Public Function EnsureFilesExist(oXML As XElement) As LEAPFunctionResult
        Dim sDocument As String = oXML.<Document_Path>.Value
        Dim sMergeFile As String = oXML.<Merge_File_Path>.Value
        For Each sPath As String In {sDocument, sMergeFile}
            If sPath Is sMergeFile AndAlso String.IsNullOrEmpty(sPath) Then Continue For
            If String.IsNullOrEmpty(sPath) OrElse Not Tools.FileSystem.FileSystem.WaitForFileToBeWrittenToDisk(sPath) Then
                _logger.Error($"EnsureFilesExist: missing file ({sPath})")
                Return LEAPFunctionResult.Failure
            End If
        Next
        Return LEAPFunctionResult.Success
    End Function

    ''' <summary>
    ''' Opens the request's document in Word (visible or not, read-only or not), reads the request into
    ''' the TalveRexument and puts it in the collection of open LEAP documents. Every merge field of the
    ''' document that the merge file's header does not name is added to missingFields.
    ''' </summary>
    Public Function InitialiseTalveRexumentOnOpen(ByRef oTalveRex As TalveRexument, oXML As XElement, bVisible As Boolean, ByRef missingFields As List(Of String), bReadOnly As Boolean) As LEAPFunctionResult
        Try
            If oTalveRex Is Nothing Then oTalveRex = New TalveRexument
            oTalveRex.ParseXML(oXML)
            Dim oDocument As Microsoft.Office.Interop.Word.Document = WordApp.Documents.Open(oTalveRex.DocumentPath, ReadOnly:=bReadOnly, Visible:=bVisible)
            oTalveRex.WordDocument = oDocument
            oTalveRex.DocumentJustOpened = True
            If oTalveRex.InternalGUID = Guid.Empty Then oTalveRex.InternalGUID = Guid.NewGuid()
            ' The document is known as ours by the LEAP_GUID of its custom part.
            oTalveRex.CustomElementsDictionary("LEAPUniqueCode") = oTalveRex.CodeUnique
            oTalveRex.CustomElementsDictionary("LEAP_GUID") = oTalveRex.InternalGUID.ToString()
            WordCustomPart.LEAPWordCustomPartTools.WriteElements(oTalveRex.LEAPWordCustomPart, oTalveRex.CustomElementsDictionary)
            If Not OfficeApplications.Word.Word.DocumentCollection.Contains(oTalveRex) Then OfficeApplications.Word.Word.DocumentCollection.Add(oTalveRex)

            If missingFields IsNot Nothing AndAlso Not String.IsNullOrEmpty(oTalveRex.MergeFilePath) AndAlso IO.File.Exists(oTalveRex.MergeFilePath) Then
                Dim sHeader As String = If(IO.File.ReadAllLines(oTalveRex.MergeFilePath, Text.Encoding.Default).FirstOrDefault(), String.Empty)
                Dim oKnown As New HashSet(Of String)(sHeader.Split(ControlChars.Tab).Select(Function(s) s.Trim(Chr(34))), StringComparer.OrdinalIgnoreCase)
                For Each oField As Microsoft.Office.Interop.Word.Field In oDocument.Fields
                    If oField.Type <> Microsoft.Office.Interop.Word.WdFieldType.wdFieldMergeField Then Continue For
                    Dim sName As String = oField.Code.Text.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Skip(1).FirstOrDefault()
                    If sName IsNot Nothing AndAlso Not oKnown.Contains(sName) AndAlso Not missingFields.Contains(sName) Then missingFields.Add(sName)
                Next
            End If
            Return LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            Return LEAPFunctionResult.Failure
        End Try
    End Function

    ''' <summary>Opens the request's document (read-only for ViewDocument) as a LEAP document.</summary>
    Public Function OpenDocument(oXML As XElement) As LEAPFunctionResult
        If EnsureFilesExist(oXML) <> LEAPFunctionResult.Success Then Return LEAPFunctionResult.Failure
        Dim oTalveRex As New TalveRexument
        Dim bReadOnly As Boolean = String.Equals(oXML.<Action>.Value, ElriZaActions.ViewDocument.ToString(), StringComparison.OrdinalIgnoreCase)
        Dim result As LEAPFunctionResult = InitialiseTalveRexumentOnOpen(oTalveRex, oXML, True, Nothing, bReadOnly)
        If result = LEAPFunctionResult.Success Then oTalveRex.EnsureDocumentFieldsEnumerated()
        Return result
    End Function

    ''' <summary>The open LEAP document the request is about: by its GUID, else by its path.</summary>
    Private Function FindDocument(oXML As XElement) As TalveRexument
        Dim oTalveRex As TalveRexument = WordMiscellaneous.GetDocumentFromCollection(If(oXML.<LEAP_GUID>.Value, oXML.<Code_Document>.Value))
        If oTalveRex IsNot Nothing Then Return oTalveRex
        Dim sPath As String = oXML.<Document_Path>.Value
        Return OfficeApplications.Word.Word.DocumentCollection.LastOrDefault(Function(d) d IsNot Nothing AndAlso String.Equals(d.DocumentPath, sPath, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Puts the merge file's values into the document's fields and tables.</summary>
    Private Function MergeDocument(oTalveRex As TalveRexument) As LEAPFunctionResult
        WordOpenAndUpdate.UnbindAndUnlockPreviousMerge(oTalveRex)
        If oTalveRex.RunNameChange Then WordRunNameChange.ChangeWordNameReference(oTalveRex, True)
        oTalveRex.DocumentJustOpened = False
        oTalveRex.InsertFieldOrTableIntoDocument()
        ' The merge file is the document's data source: a form letter showing its record.
        If oTalveRex.MergeFieldsAndAutoFieldsCount > 0 AndAlso oTalveRex.MergeFilePath <> String.Empty Then
            With DocumentOf(oTalveRex).MailMerge
                .MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters
                .OpenDataSource(oTalveRex.MergeFilePath)
                .ViewMailMergeFieldCodes = False
            End With
        End If
        If Trim(oTalveRex.TableSizes) <> String.Empty AndAlso Trim(oTalveRex.TableFields) <> String.Empty Then WordTables.RecreateZendaLio(oTalveRex)
        ' Content-control fields take the matter's values from its data.
        If ElriZa.Services.DI.ServiceLocator.Resolve(Of ICustomXmlService)().HasContentControls(DocumentOf(oTalveRex)) Then OfficeApplications.Word.Word.MergeDocumentContentControls(oTalveRex)
        WordFunctionalityMessages.RelinkHeaderAndFooterFields(oTalveRex.WordDocument)
        Return LEAPFunctionResult.Success
    End Function

    ''' <summary>After OpenDocument: merges the opened document with the request's merge file.</summary>
    Public Function ContinueAfterOpenWithUpdate(oXML As XElement, openResult As LEAPFunctionResult, ByRef isProcessing As Boolean) As LEAPFunctionResult
        If openResult <> LEAPFunctionResult.Success Then Return openResult
        Dim oTalveRex As TalveRexument = FindDocument(oXML)
        If oTalveRex Is Nothing Then Return LEAPFunctionResult.Failure
        isProcessing = True
        Try
            Return MergeDocument(oTalveRex)
        Finally
            isProcessing = False
        End Try
    End Function

    ''' <summary>After OpenDocument: the opened container document is merged as with an update.</summary>
    Public Function ContinueAfterOpenWithOverwriteBody(oXML As XElement, openResult As LEAPFunctionResult, ByRef isProcessing As Boolean) As LEAPFunctionResult
        Return ContinueAfterOpenWithUpdate(oXML, openResult, isProcessing)
    End Function

    ''' <summary>Reads the request into the open document it names and merges it again; opens it first where it is not open.</summary>
    Public Function UpdateDocument(oXML As XElement, ByRef isProcessing As Boolean) As LEAPFunctionResult
        Dim oTalveRex As TalveRexument = FindDocument(oXML)
        If oTalveRex Is Nothing Then Return ContinueAfterOpenWithUpdate(oXML, OpenDocument(oXML), isProcessing)
        oTalveRex.ParseXML(oXML)
        Return ContinueAfterOpenWithUpdate(oXML, LEAPFunctionResult.Success, isProcessing)
    End Function

    ''' <summary>Shows Word's comparison of the open document with the copy the request names.</summary>
    Public Function CompareDocuments(oXML As XElement) As LEAPFunctionResult
        Dim oTalveRex As TalveRexument = FindDocument(oXML)
        Dim sOther As String = If(oXML.<Saved_Copy_Path>.Value, oXML.<Document_Path>.Value)
        If oTalveRex Is Nothing OrElse String.IsNullOrEmpty(sOther) OrElse Not IO.File.Exists(sOther) Then Return LEAPFunctionResult.Failure
        Dim oRevised As Microsoft.Office.Interop.Word.Document = WordApp.Documents.Open(sOther, ReadOnly:=True, Visible:=False)
        CallByName(WordApp, "CompareDocuments", CallType.Method, DocumentOf(oTalveRex), oRevised)
        Return LEAPFunctionResult.Success
    End Function

    ''' <summary>Closes the document without saving: its changes are dropped.</summary>
    Public Function DiscardDocument(oXML As XElement) As LEAPFunctionResult
        Dim oTalveRex As TalveRexument = FindDocument(oXML)
        If oTalveRex Is Nothing Then Return LEAPFunctionResult.Failure
        oTalveRex.CancelDocument(False, True, True)
        Return LEAPFunctionResult.Success
    End Function

    ''' <summary>LEAP has taken the document in: the request's details become the document's.</summary>
    Public Function DocumentImported(oXML As XElement) As LEAPFunctionResult
        Dim oTalveRex As TalveRexument = FindDocument(oXML)
        If oTalveRex Is Nothing Then Return LEAPFunctionResult.Failure
        oTalveRex.ParseXML(oXML)
        Return LEAPFunctionResult.Success
    End Function

    ''' <summary>LEAP has stored the saved document: Word's copy is marked saved.</summary>
    Public Function DocumentSaved(oXML As XElement) As LEAPFunctionResult
        Dim oTalveRex As TalveRexument = FindDocument(oXML)
        If oTalveRex Is Nothing Then Return LEAPFunctionResult.Failure
        DocumentOf(oTalveRex).Saved = True
        Return LEAPFunctionResult.Success
    End Function

    ''' <summary>Opens an attachment read-only, outside the LEAP documents.</summary>
    ''' <summary>
    ''' Toolbar recovery: the failed request of the context is run again as an update (which opens
    ''' the document where it is not open); without a context, the active document must be ours.
    ''' </summary>
    Public Function RecoverFromToolbar(recoveryContext As ToolbarRecoveryContext) As LEAPFunctionResult
        Try
            If recoveryContext Is Nothing OrElse recoveryContext.RequestXml Is Nothing Then
                Dim oTalveRex As TalveRexument = Nothing
                Return CType(OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(oTalveRex, False), LEAPFunctionResult)
            End If
            Dim isProcessing As Boolean = False
            Dim result As LEAPFunctionResult = UpdateDocument(recoveryContext.RequestXml, isProcessing)
            If result = LEAPFunctionResult.Success Then OfficeApplications.Word.Word.LEAPToolbarAfterWordAction(recoveryContext.RequestXml)
            Return result
        Catch ex As Exception
            _logger.Error(ex)
            Return LEAPFunctionResult.Failure
        End Try
    End Function

    Public Function OpenAttachment(oXML As XElement) As LEAPFunctionResult
        Dim sPath As String = oXML.<Document_Path>.Value
        If String.IsNullOrEmpty(sPath) OrElse Not Tools.FileSystem.FileSystem.WaitForFileToBeWrittenToDisk(sPath) Then Return LEAPFunctionResult.Failure
        WordApp.Documents.Open(sPath, ReadOnly:=True, Visible:=True)
        Return LEAPFunctionResult.Success
    End Function

    Public Function DocumentSave(oWordDocument As Object) As LEAPFunctionResult
        Try
            CType(oWordDocument, Microsoft.Office.Interop.Word.Document).Save()
            Return LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            Return LEAPFunctionResult.Failure
        End Try
    End Function

    ''' <summary>Saves the document under sPath, in the given format (None: the format it has).</summary>
    Public Function DocumentSaveAs(oWordDocument As Object, sPath As String, eFormat As OfficeApplications.Word.WordSaveFormat) As LEAPFunctionResult
        Try
            Dim oDocument = CType(oWordDocument, Microsoft.Office.Interop.Word.Document)
            If eFormat = OfficeApplications.Word.WordSaveFormat.None Then
                oDocument.SaveAs2(FileName:=sPath)
            Else
                oDocument.SaveAs2(FileName:=sPath, FileFormat:=CInt(eFormat))
            End If
            Return LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            Return LEAPFunctionResult.Failure
        End Try
    End Function

    ''' <summary>Whether any open document is shown in Word's read mode.</summary>
    Public Function AnyDocumentInReadMode() As Boolean
        For Each oDocument As Microsoft.Office.Interop.Word.Document In WordApp.Documents
            If oDocument.ActiveWindow IsNot Nothing AndAlso oDocument.ActiveWindow.View.ReadingLayout Then Return True
        Next
        Return False
    End Function

    ''' <summary>Whether Word shows a print preview.</summary>
    Public Function AnyDocumentInPreviewMode() As Boolean
        Return CBool(CallByName(WordApp, "PrintPreview", CallType.Get))
    End Function

    ''' <summary>Detaches the template the document was attached to on the writer's machine.</summary>
    Public Async Function RemoveWordAddIn(oWordDocument As Object) As Threading.Tasks.Task
        Await Threading.Tasks.Task.Yield()
        Dim oDocument = CType(oWordDocument, Microsoft.Office.Interop.Word.Document)
        CallByName(oDocument, "AttachedTemplate", CallType.Let, CallByName(WordApp, "NormalTemplate", CallType.Get))
    End Function

    ''' <summary>Drops the document variables other programs left in the document.</summary>
    Public Async Function ClearThirdPartyAppSettings(oWordDocument As Object, oTalveRex As TalveRexument) As Threading.Tasks.Task
        Await Threading.Tasks.Task.Yield()
        Dim oDocument = CType(oWordDocument, Microsoft.Office.Interop.Word.Document)
        For Each oVariable In oDocument.Variables.Cast(Of Microsoft.Office.Interop.Word.Variable)().ToList()
            If Not oVariable.Name.StartsWith("LEAP", StringComparison.OrdinalIgnoreCase) AndAlso Not oVariable.Name.StartsWith("JS.", StringComparison.OrdinalIgnoreCase) Then oVariable.Delete()
        Next
    End Function

#End Region

End Module
