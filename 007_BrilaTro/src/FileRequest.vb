' Collects the files requested for a matter into a fresh per-request folder and can turn them into
' PDFs that are optionally password-protected or merged into one. Setting MatterID loads the
' matter's document list. Callers then fill InputRecords and call GetFiles. For each record,
' GetFiles calls FileRequestController, which resolves the record through ReturnFileXMLFromDocList
' and hands it to the document, search or file handler. Each handler copies or creates a file,
' then appends its path to ReturnedFiles and its locked flag to the shared dictionary, which
' PDFFiles later reads. Errors are appended to ErrorMessage and reported, not thrown to the
' caller.
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.ServiceModel
Imports Leap.PdfPrinting
Imports BrilaTro.OfficeApplications
Imports BrilaTro.Request
Imports BrilaTro.Tools
Imports ElriZa.Core
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
<Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced),  _
 Global.System.ServiceModel.MessageContractAttribute([WrapperName]:="FileRequest", [WrapperNamespace]:="http://bratania.example/svc", IsWrapped:=true)>  _
Public Class FileRequest
    Implements IDisposable

    <Global.System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://bratania.example/svc")> _
    Public FirmGuid As Global.System.Guid

    <Global.System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://bratania.example/svc")> _
    Public Offset As Long

    <Global.System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://bratania.example/svc")> _
    Public RelativePath As String

    ''' <summary>
    ''' Neither this constructor nor the three-argument one runs NewCommon, so the logger, the input
    ''' and output lists and the output directory stay unset on such instances.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal FirmGuid As Global.System.Guid, ByVal Offset As Long, ByVal RelativePath As String)
        MyBase.New()
        Me.FirmGuid = FirmGuid
        Me.Offset = Offset
        Me.RelativePath = RelativePath
    End Sub
    ''' <summary>
    ''' Once any document reports that it opened Word, this stays True. GetFiles then calls
    ''' CleanUpWordSession in its Finally block.
    ''' </summary>
    Private Property DidWeOpenWord As Boolean
#Region "Implementation of IDisposable"

    ''' <summary>
    ''' Only records the disposed flag; no resources are released here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_bDisposedValue Then

        End If
        m_bDisposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region '#Region "Implementation of IDisposable"

    ''' <summary>
    ''' NewCommon runs first, so the lists and output folder exist before the MatterID setter
    ''' fetches the document list.
    ''' </summary>
    Public Sub New(ByVal oMatterGUID As Guid)

        MyBase.New()

        NewCommon()

        Me.MatterID = oMatterGUID.ToString
    End Sub

    ''' <summary>
    ''' The flag is stored before MatterID is assigned, so the document-list fetch uses the caller's
    ''' choice; the fetch may then overwrite it with the result's own UseLocalResources.
    ''' </summary>
    Public Sub New(ByVal bUseLocalResources As Boolean, ByVal oMatterGUID As Guid)

        MyBase.New()

        NewCommon()

        m_bUseLocalResources = bUseLocalResources
        Me.MatterID = oMatterGUID.ToString
    End Sub

    ''' <summary>
    ''' Each request gets its own output folder, named by a new GUID under the PDF directory (for
    ''' example PDF\&lt;guid&gt;), so concurrent requests never share output paths.
    ''' </summary>
    Private Sub NewCommon()
        _logger = LoggerFactory.Create("FileRequest")
        m_sID = Guid.NewGuid.ToString
        m_bDisposedValue = False
        m_oInput = New List(Of XElement)
        m_oOutput = New List(Of String)
        m_oOutputDirectory = New DirectoryInfo(CombinePath(My.DirectoryPaths.DirectoryPaths.PDF.FullName, m_sID))
        OutputFormat = FileRequestFormat.Original
        If Not m_oOutputDirectory.Exists Then
            m_oOutputDirectory.Create()
        End If
    End Sub

    Private m_oDeletetor As New Deletetor
    Private m_sErrorMessage As String
    Private m_bDisposedValue As Boolean
    Private m_oDocListXML As XElement
    Private m_sID As String
    Private m_oInput As List(Of XElement)
    Private m_sMatterID As String
    Private m_oOutput As List(Of String)
    ''' <summary>
    ''' Declared as Object, so the Add calls in the handlers are late-bound. Keys are output paths,
    ''' and Dictionary.Add throws ArgumentException if a path is added twice.
    ''' </summary>
    Private m_oIsLeapLockedDict As Object = New Dictionary(Of String, Boolean)
    Private m_oOutputDirectory As DirectoryInfo
    Private m_bUseLocalResources As Boolean = False
    Private _logger As ILogger

    Public Property AddSecurity As Boolean = False
    Public Property SecurePassword As String
    Public Property CombinedPDF As Boolean = False
    Public Property CombinePDFName As String = String.Empty
    Public Property AddBookmarks As Boolean = False
    Public Property CallBack As XElement = Nothing

    Public ReadOnly Property ErrorMessage As String
        Get
            Return m_sErrorMessage
        End Get
    End Property
    Public ReadOnly Property InputRecords As List(Of XElement)
        Get
            Return m_oInput
        End Get
    End Property

    ''' <summary>
    ''' Setting this clears the cached document list and reloads it. If the load fails, the ID is
    ''' reset to Nothing, which Validate later rejects. Assigning Nothing or an empty string leaves
    ''' the document list Nothing.
    ''' </summary>
    Public Property MatterID As String
        Get
            Return m_sMatterID
        End Get
        Set(value As String)
            ' unique matter code
            Me.m_sMatterID = value
            m_oDocListXML = Nothing
            If Not String.IsNullOrEmpty(m_sMatterID) Then
                Dim oRet As DocumentListResult = My.Matters.MatterInformation.GetDocList(m_sMatterID.ToGUID, m_bUseLocalResources)
                m_bUseLocalResources = oRet.UseLocalResources
                If oRet.FunctionResult = LEAPFunctionResult.Failure Then
                    m_sMatterID = Nothing
                    Exit Property
                End If
                If oRet.DocumentList IsNot Nothing Then
                    m_oDocListXML = oRet.DocumentList
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property OutputDirectory As System.IO.DirectoryInfo
        Get
            Return Me.m_oOutputDirectory
        End Get
    End Property
    Public Property OutputFormat As FileRequestFormat
    Public ReadOnly Property ReturnedFiles As List(Of String)
        Get
            Return Me.m_oOutput
        End Get
    End Property

    Public ReadOnly Property ReturnedIsLeapLockedDict As Dictionary(Of String, Boolean)
        Get
            Return CType(Me.m_oIsLeapLockedDict, Dictionary(Of String, Boolean))
        End Get
    End Property
    Public ReadOnly Property UseLocalResources As Boolean
        Get
            Return m_bUseLocalResources
        End Get
    End Property

    ''' <summary>
    ''' Creates one matter document in the output folder and returns Success only when a file was
    ''' produced. An offline fetch failure exits with Failure and adds no text to ErrorMessage.
    ''' </summary>
    Private Function FileRequestGetDocument(ByVal oDocumentDocListXML As XElement, isLeapLocked As Boolean) As LEAPFunctionResult
        Dim nRet As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oDocument As Document = Nothing
        Dim oFileInfo As FileInfo = Nothing
        Dim sDocID As String = ""

        Try
            ' The VB Value axis returns Nothing when there is no RecordId child, which triggers
            ' the ArgumentException below.
            sDocID = oDocumentDocListXML.<RecordId>.Value
            If IsNothing(sDocID) Then
                Throw New System.ArgumentException("Attachment Record ID is missing", "RecordId")
            End If
            _logger.Debug($"Working with Document: {sDocID}")
            oDocument = New Document(sDocID, oDocumentDocListXML.<BaseVersion>.Value, m_bUseLocalResources, True)

            If oDocument.OfflineModeFailedToGetDocument Then
                Exit Try
            End If

            ' Any format other than Original, HTML included, asks the document for a PDF.
            oFileInfo = oDocument.CreateFile(m_oOutputDirectory, IIf(OutputFormat <> FileRequestFormat.Original, FileRequestFormat.PDF, FileRequestFormat.Original))
            If Not DidWeOpenWord Then DidWeOpenWord = oDocument.DidWeOpenWord
            ' The Word merge file is queued for deletion whether or not CreateFile succeeded;
            ' GetFiles starts the deletion in its Finally block.
            m_oDeletetor.AddFile(oDocument.WordMergeFilePath)

            If IsNothing(oFileInfo) Then
                m_sErrorMessage &= sDocID & " failed"
                _logger.Debug($"{sDocID} failed")
                Exit Try
            Else
                m_oOutput.Add(oFileInfo.FullName)
                m_oIsLeapLockedDict.Add(oFileInfo.FullName, isLeapLocked)
            End If
            nRet = LEAPFunctionResult.Success
        Catch ex As ArgumentException
            m_sErrorMessage &= ex.ToString
            _logger.Error(ex, m_sErrorMessage)
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            If oDocument IsNot Nothing AndAlso oDocument.OfflineModeFailedToGetDocument Then
                Dim oCustomException As New BrilaTroException("The requested document is not available in local resources.", ex)
                m_sErrorMessage &= oCustomException.ToString
                _logger.Error(oCustomException, m_sErrorMessage)
                ErrorHandlerUtils.ShowExpectedError(oCustomException, My.AutomationSettings.ApplicationName, "")
            Else
                m_sErrorMessage &= ex.ToString
                _logger.Error(ex, m_sErrorMessage)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End If
        End Try
        _logger.Debug($"FileRequestGetDocument: {sDocID} {nRet}")
        oDocument = Nothing
        oFileInfo = Nothing
        Return nRet
    End Function

    ''' <summary>
    ''' The element's text is a full source path. The file is copied into the output folder under a
    ''' cleaned name, and both the copy's path and its locked flag are recorded.
    ''' </summary>
    Private Function FileRequestGetFile(ByVal oFileXML As XElement, isLeapLocked As Boolean) As LEAPFunctionResult
        Dim oNewFileInfo As FileInfo = Nothing
        Dim nRet As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oFile As FileInfo = Nothing
        Dim sFilename As String = String.Empty
        Dim sSourceFile As String = String.Empty
        Try
            If String.IsNullOrEmpty(oFileXML.Value) Then
                _logger.Debug($"{NameOf(FileRequestGetFile)}: File xml is nothing")
                Exit Try
            End If
            Dim sFileXML As String = oFileXML.Value.Trim
            oFile = New IO.FileInfo(sFileXML)
            If Not oFile.Exists Then
                _logger.Debug($"{NameOf(FileRequestGetFile)}: File doesn't exist at ({sFileXML})")
                Exit Try
            End If
            sFilename = oFile.Name
            ' A Name attribute renames the copy but keeps the source extension: a source of
            ' C:\x\a.docx with Name="Letter" becomes Letter.docx.
            If Not String.IsNullOrEmpty(oFileXML.@Name) Then
                sFilename = oFileXML.@Name & oFile.Extension
            End If
            sFilename = Tools.FileSystem.FileSystem.RemoveInvalidCharsFromFilename(sFilename, "_"c)

            ' A name that is a reserved word exits with Failure and no ErrorMessage text, which
            ' stops GetFiles' loop.
            If Tools.FileSystem.FileSystem.IsFileNameAReservedWord(sFilename) Then
                _logger.Debug($"{NameOf(FileRequestGetFile)} Exiting - has been called with a Reserved File Name ""{sFilename}""")
                Exit Try
            End If
            ' The number-suffix option is passed so the name builder can produce a distinct name
            ' inside the output folder.
            oNewFileInfo = New FileInfo(Tools.FileSystem.FileSystem.ConstructFileName(Me.m_oOutputDirectory.FullName, sFilename, IO.Path.GetExtension(sFilename), Tools.FileSystem.FileSystem.FileNameSuffix.Number))
            oFile.CopyTo(oNewFileInfo.FullName)
            m_oOutput.Add(oNewFileInfo.FullName)
            m_oIsLeapLockedDict.Add(oNewFileInfo.FullName, isLeapLocked)
            nRet = LEAPFunctionResult.Success
        Catch ex As Exception
            m_sErrorMessage &= ex.ToString
            _logger.Error(ex, m_sErrorMessage)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        oNewFileInfo = Nothing
        oFile = Nothing
        _logger.Debug($"FileRequestGetFile: {oFileXML.Value} {nRet}")
        Return nRet
    End Function

    ''' <summary>
    ''' Copies a search result identified by OrderId and RecordId into the output folder.
    ''' </summary>
    Private Function FileRequestGetSearch(ByVal oDocListXML As XElement, isLeapLocked As Boolean) As LEAPFunctionResult
        Dim nRet As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oFileInfo As FileInfo = Nothing
        Try
            If String.IsNullOrEmpty(oDocListXML.<OrderId>.Value) Then
                Throw New ArgumentException("Attachment Order ID is missing", "OrderId")
            End If
            _logger.Debug($"Working with Search: {oDocListXML.<OrderId>.Value}")
            Dim oSearch As New Search(oDocListXML.<OrderId>.Value, oDocListXML.<RecordId>.Value)

            ' A missing conversion file is reported only as a warning and adds nothing to
            ' ErrorMessage. The result is still Failure, so GetFiles stops processing the
            ' remaining records.
            If oSearch.MissingConversionFile Then
                Throw New BrilaTroFileMissingFromConvertedData
            End If

            oFileInfo = oSearch.CreateCopy(Me.m_oOutputDirectory)
            If IsNothing(oFileInfo) Then
                m_sErrorMessage &= "Search: " & oDocListXML.<OrderId>.Value & " failed"
                _logger.Debug($"{oDocListXML.<OrderId>.Value} failed")
                Exit Try
            Else
                m_oOutput.Add(oFileInfo.FullName)
                m_oIsLeapLockedDict.Add(oFileInfo.FullName, isLeapLocked)
            End If
            nRet = LEAPFunctionResult.Success
        Catch ex As ArgumentException
            _logger.Error(ex, Nothing)
            m_sErrorMessage &= ex.ToString
            ErrorHandlerUtils.ShowExpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Catch ex As BrilaTroFileMissingFromConvertedData
            _logger.Warning(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedWarning(ex, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            m_sErrorMessage &= ex.ToString
            _logger.Error(ex, m_sErrorMessage)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        _logger.Debug($"{NameOf(FileRequestGetSearch)}: {oDocListXML.<OrderId>.Value} {nRet}")
        oFileInfo = Nothing
        Return nRet
    End Function

    ''' <summary>
    ''' Returns Failure as soon as any record fails. In that case PDFFiles never runs, and
    ''' ReturnedFiles keeps the original-format files collected so far.
    ''' </summary>
    Public Function GetFiles(Optional showProgress As Boolean = True, Optional bByPassMatterIDCheck As Boolean = False) As LEAPFunctionResult
        Dim nRet As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            ' Failures here raise ValidationException, which skips processing and is reported as
            ' an expected error.
            Validate(bByPassMatterIDCheck)

            For Each Item In Me.m_oInput
                If FileRequestController(Item) <> LEAPFunctionResult.Success Then
                    Exit Try
                End If
            Next
            nRet = Me.PDFFiles(showProgress)
        Catch excValidation As ValidationException
            _logger.Error(excValidation, Nothing)
            m_sErrorMessage &= excValidation.ToString
            ErrorHandlerUtils.ShowExpectedError(excValidation, My.AutomationSettings.ApplicationName, "")
        Catch ex As Exception
            m_sErrorMessage &= ex.ToString
            _logger.Error(ex, m_sErrorMessage)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "Unable to get files")
        Finally
            If Not IsNothing(m_oDeletetor) Then
                m_oDeletetor.Start()
            End If

            If (DidWeOpenWord) Then CleanUpWordSession()
        End Try
        _logger.Debug($"{NameOf(GetFiles)}: {nRet}")
        Return nRet
    End Function

    ''' <summary>
    ''' The checks apply only when the flag is True and no record has Type "File". With records
    ''' typed Document, Search and File, two of three differ from "File", so the checks are skipped.
    ''' An empty input gives 0 = 0, so the checks apply.
    ''' </summary>
    Private Sub Validate(bByPassMatterIDCheck As Boolean)
        If (bByPassMatterIDCheck) Then
            If (m_oInput.Where(Function(oRecord) oRecord.Attribute("Type").Value <> "File").ToList.Count = m_oInput.Count) Then
                If (String.IsNullOrEmpty(m_sMatterID)) Then
                    Throw New ValidationException("The Matter Code Unqiue can not be null")
                End If
                If (IsNothing(m_oDocListXML)) Then
                    Throw New ValidationException("The Document List for this matter is Null")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Routes one input record to its handler. Any exception is rethrown wrapped in
    ''' BrilaTroException and reaches GetFiles' general handler.
    ''' </summary>
    Private Function FileRequestController(ByVal oFileXML As XElement) As LEAPFunctionResult
        Dim nRequestType As FileRequestTypes = FileRequestTypes.Document
        Dim nRet As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            Dim bIsLeapLocked As Boolean = False
            ' The Locked child is read and removed before lookup because an element's Value joins
            ' all descendant text. For example, <Item>abc<Locked>true</Locked></Item> has Value
            ' "abctrue", which would match no record ID. The removal changes the element held in
            ' InputRecords.
            Dim oLocked As XElement = oFileXML.Element("Locked")
            If oLocked IsNot Nothing Then
                bIsLeapLocked = CBool(oLocked.Value)
                oFileXML.Element("Locked").Remove()
            End If
            ' nRequestType is passed ByRef and starts as Document; the lookup may change it to
            ' File, Search or Attachment.
            oFileXML = ReturnFileXMLFromDocList(oFileXML, nRequestType)

            If Not IsNothing(oFileXML) Then
                ' Attachment has no case here, so a record resolved to an attachment returns
                ' Failure.
                Select Case nRequestType
                    Case FileRequestTypes.Search
                        nRet = FileRequestGetSearch(oFileXML, bIsLeapLocked)
                    Case FileRequestTypes.Document
                        nRet = FileRequestGetDocument(oFileXML, bIsLeapLocked)
                    Case FileRequestTypes.File
                        nRet = FileRequestGetFile(oFileXML, bIsLeapLocked)
                End Select
            End If
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
        Return nRet
    End Function

    ''' <summary>
    ''' Converts only when OutputFormat is PDF; for Original and HTML it returns Success and leaves
    ''' ReturnedFiles unchanged.
    ''' </summary>
    Private Function PDFFiles(ByVal showProgress As Boolean) As LEAPFunctionResult

        Dim oFiles As New List(Of String)
        Dim sPassword As String = Nothing
        Dim nRet As LEAPFunctionResult = LEAPFunctionResult.Success
        Try
            If showProgress Then
                StatusForm.StatusFormAddMessage("Preparing PDF files. Please Wait ...")
            End If

            If OutputFormat = FileRequestFormat.PDF Then
                If Me.AddSecurity Then
                    ' An empty or whitespace password is replaced by a random ten-character one.
                    ' The password is not exposed back to the caller.
                    sPassword = CType(IIf(String.IsNullOrWhiteSpace(Me.SecurePassword), Me.GenerateRandomPassword, Me.SecurePassword), String)
                End If

                Dim dOutputFiles = New Dictionary(Of String, String)
                Dim DictLeapLocked = Me.ReturnedIsLeapLockedDict

                Using ConvertPdf = New PdfService
                    For Each OutputFile In Me.ReturnedFiles
                        ' Files that are already PDFs keep their base name and are not converted.
                        ' Other files get a new GUID name: OutDir\Letter.docx becomes
                        ' OutDir\<guid>.pdf.
                        Dim sOUTFILESTR As String = String.Format("{0}\{1}.pdf", OutputDirectory.FullName, IIf(UCase(OutputFile).EndsWith(".PDF"), IO.Path.GetFileNameWithoutExtension(OutputFile), Guid.NewGuid))
                        If Not UCase(OutputFile).EndsWith(".PDF") Then
                            _logger.Debug($"Creating PDF: {sOUTFILESTR}")
                            OfficeApplications.Word.Word.DocumentSaveInProgress = True
                            ' When merging, individual files are converted without a password and
                            ' the password is applied once to the merged file.
                            ' DocumentSaveInProgress is raised around each conversion and merge.
                            ConvertPdf.Convert(OutputFile, sOUTFILESTR, CType(IIf(CombinedPDF, Nothing, sPassword), String), DictLeapLocked(OutputFile))
                            OfficeApplications.Word.Word.DocumentSaveInProgress = False
                        End If
                        oFiles.Add(sOUTFILESTR)
                        ' Each PDF path is mapped to the source file's name, and that map is given
                        ' to Merge along with the bookmark option.
                        dOutputFiles.Add(sOUTFILESTR, IO.Path.GetFileName(OutputFile))
                    Next
                    ' ReturnedFiles now lists PDF paths instead of the collected originals.
                    m_oOutput = oFiles

                    If CombinedPDF Then
                        Dim sCombinedPdfName = String.Format("{0}\{1}.pdf", OutputDirectory.FullName, Guid.NewGuid)
                        _logger.Debug($"Combined PDF Name: {sCombinedPdfName}")
                        OfficeApplications.Word.Word.DocumentSaveInProgress = True
                        ConvertPdf.Merge(dOutputFiles, sCombinedPdfName, sPassword, AddBookmarks)
                        OfficeApplications.Word.Word.DocumentSaveInProgress = False
                        ' With CombinedPDF set, ReturnedFiles ends up holding only the merged
                        ' file's path.
                        m_oOutput.Clear()
                        m_oOutput.Add(sCombinedPdfName)
                    End If
                End Using
            End If

        Catch ex As Exception
            nRet = LEAPFunctionResult.Failure
            m_sErrorMessage &= ex.ToString
            _logger.Error(ex, m_sErrorMessage)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        Finally
            If showProgress Then
                StatusForm.StatusFormRemoveLastMessage()
            End If
        End Try
        _logger.Debug($"{NameOf(PDFFiles)}: {nRet}")
        Return nRet
    End Function

    ''' <summary>
    ''' ReturnFileXMLFromDocList chooses one of these values for each input record.
    ''' </summary>
    Public Enum FileRequestTypes
        Document = 0
        Search = 1
        File = 2
        Attachment = 3
    End Enum
    ''' <summary>
    ''' Original keeps source formats; PDF and HTML both make documents render as PDF, but only PDF
    ''' triggers PDFFiles' conversion step.
    ''' </summary>
    Public Enum FileRequestFormat
        Original = 0
        PDF = 1
        HTML = 2
    End Enum

    ''' <summary>
    ''' Resolves in order. An element whose text is an existing path stays as-is and becomes File.
    ''' Otherwise a document-list record with a matching RecordId is returned as Document, or as
    ''' Search if it has an OrderId child. Otherwise a record whose first attachment GUID matches is
    ''' returned as Attachment. When nothing matches, it returns Nothing and appends a message to
    ''' ErrorMessage.
    ''' </summary>
    Private Function ReturnFileXMLFromDocList(ByVal oFileXML As XElement, ByRef oRequestType As FileRequestTypes) As XElement
        Dim oFileXMLLocal As XElement = oFileXML
        Try
            Dim sRecordID As String = oFileXML.Value
            If System.IO.File.Exists(sRecordID) Then
                oRequestType = FileRequestTypes.File
                Exit Try
            End If

            ' If the matter's document list was never loaded, this throws, and the error is
            ' rethrown as BrilaTroException.
            oFileXMLLocal = m_oDocListXML.Elements.Where(Function(oRecord) oRecord.<RecordId>.Value = sRecordID).FirstOrDefault
            If Not IsNothing(oFileXMLLocal) Then
                If Not IsNothing(oFileXMLLocal.Element("OrderId")?.Value) Then
                    oRequestType = FileRequestTypes.Search
                End If
                Exit Try
            End If

            ' The Value axis reads only the first Attachment/GUID of each record, so later
            ' attachments never match.
            oFileXMLLocal = m_oDocListXML.Elements.Where(Function(oRecord) oRecord.<Attachments>.<Attachment>.<GUID>.Value = sRecordID).FirstOrDefault
            If Not IsNothing(oFileXMLLocal) Then
                oRequestType = FileRequestTypes.Attachment
                Exit Try
            End If
            Dim sMessage = $"Could not find {sRecordID} in {m_sMatterID}_DocList.xml"
            _logger.Debug(sMessage)
            m_sErrorMessage &= sMessage
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        Return oFileXMLLocal
    End Function

    ''' <summary>
    ''' Takes the first ten of the GUID's 32 hex digits. It has no declared return type and returns
    ''' Object, which PDFFiles casts to String.
    ''' </summary>
    Private Function GenerateRandomPassword()
        Dim guidResult As String = Guid.NewGuid().ToString().Replace("-", "")
        Return guidResult.Substring(0, 10)
    End Function

End Class
