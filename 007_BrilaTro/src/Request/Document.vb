' Represents one document record held on the server, identified by a record ID, and produces a
' local copy of its latest version. The constructor finds the record's cached XML and refreshes it
' from the server unless local resources are requested. PopulateInfo then reads the name, lock
' flag, extension and latest-version element through GetDocumentXML, which downloads and reloads
' the XML until its base version reaches the requested one. CreateFile fetches the version file
' through DownloadFromServer. It then either copies that file to the output folder or, for Word
' formats, builds a merge data file and passes both to the Word preparation routine.
' DownloadFromServer, CreateFile and the helpers they call catch and log their own exceptions, and
' they report failure through a result value or Nothing.
Imports System.IO
Imports System.ServiceModel
Imports System.Xml
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Utils.ErrorHandlerUtils

Namespace Request
    ''' <summary>
    ''' The constructor fills the state once. CreateFile also sets the attachment and merge file
    ''' paths that AttachmentFileNamePath and WordMergeFilePath expose.
    ''' </summary>
    Friend Class Document
        Private m_sAttachmentFileNamePath As String = String.Empty
        Private m_sRecordID As String = String.Empty
        Private m_oDocumentXMLFile As IO.FileInfo = Nothing
        ''' <summary>
        ''' Minimum base version that the cached document XML must carry. GetDocumentXML downloads
        ''' the XML again while the file's BaseVersion is lower than this.
        ''' </summary>
        Private m_sDocListBaseVersion As Integer
        Private m_sFileExtension As String = String.Empty
        Private m_sFileName As String = String.Empty
        Private m_sMappingGUID As String = String.Empty
        Private m_sName As String = String.Empty
        Private m_sWordMergeFileNamePath As String = String.Empty
        Private m_bLocked As Boolean = False
        Private m_bShowProgress As Boolean = True
        Private ReadOnly _logger As ILogger
        Private QueryServiceEndpointAddress As EndpointAddress
        Private FileServiceEndpointAddress As EndpointAddress
        ''' <summary>
        ''' Set only when local resources were requested and no cached document XML exists. In that
        ''' case PopulateInfo is skipped, so Name, FileExtension and the latest-version data stay
        ''' empty, and callers should check this flag before using the object.
        ''' </summary>
        Public OfflineModeFailedToGetDocument As Boolean = False

        Sub New(ByVal sRecordId As String, ByVal sBaseVersion As String, Optional useLocalResources As Boolean = False, Optional bShowProgress As Boolean = True)
            _logger = LoggerFactory.Create("Document")
            ' The arguments are checked in order, so an empty record ID is reported even when the
            ' base version is also invalid.
            If String.IsNullOrEmpty(sRecordId) Then
                Throw New BrilaTroInvalidArgumentException("Record Id can not be empty")
            ElseIf String.IsNullOrEmpty(sBaseVersion) Then
                Throw New BrilaTroInvalidArgumentException("Base version can not be empty")
            ElseIf Not IsNumeric(sBaseVersion) Then
                Throw New BrilaTroInvalidArgumentException("Base version must be numeric")
            Else

                m_sRecordID = sRecordId
                ' The numeric string is converted to Integer here, so a value IsNumeric accepts
                ' but Integer cannot hold throws OverflowException instead of
                ' BrilaTroInvalidArgumentException.
                m_sDocListBaseVersion = sBaseVersion
                m_bShowProgress = bShowProgress

                ' The cached XML path comes from the record ID; the file need not exist yet.
                m_oDocumentXMLFile = My.FilePaths.DocumentXML(sRecordId)

                _logger.Debug($"DocumentXMLFileNamePath: {m_oDocumentXMLFile.FullName}")
                ' When online and the XML is already cached, it is refreshed before reading. When
                ' it is not cached, nothing is downloaded here, but LoadDocumentXML downloads it
                ' during PopulateInfo, so online construction attempts a download either way.
                If m_oDocumentXMLFile.Exists AndAlso useLocalResources = False Then
                    'Download the latest  document XML file
                    DownloadDocumentXML()
                End If

                ' In local mode with the XML cached, PopulateInfo still runs, and GetDocumentXML
                ' can still download if the cached base version is older than the requested one.
                If useLocalResources AndAlso Not m_oDocumentXMLFile.Exists Then
                    OfflineModeFailedToGetDocument = True
                    _logger.Debug($"UseLocalResources is ON and we cannot get the document XML.")
                    Exit Sub
                Else
                    PopulateInfo()
                End If

            End If
        End Sub

        Public ReadOnly Property AttachmentFileNamePath() As String
            Get
                Return m_sAttachmentFileNamePath
            End Get
        End Property

        Public Property DidWeOpenWord As Boolean = False

        Public ReadOnly Property Exists() As Boolean
            Get
                ' An empty latest-version GUID counts as not downloaded. Otherwise the local copy
                ' is expected in UserInstanceDocuments, named by the GUID plus the extension, for
                ' example the GUID followed by .docx.
                If LatestVersionGUID = Guid.Empty Then
                    _logger.Debug("LatestVersionGUID is empty")
                    Return False
                Else
                    Return File.Exists(CombinePath(My.DirectoryPaths.UserInstanceDocuments.FullName, $"{LatestVersionGUID.ToString}{m_sFileExtension}"))
                End If

            End Get
        End Property

        Public ReadOnly Property FileExtension() As String
            Get
                Return m_sFileExtension
            End Get
        End Property

        ''' <summary>
        ''' Re-read from LatestVersionXML on every access; nothing is cached.
        ''' </summary>
        Private ReadOnly Property LatestVersionGUID() As Guid
            Get
                Return (LatestVersionXML.<DocumentVersionId>.Value).ToGUID
            End Get
        End Property

        ''' <summary>
        ''' Same path that Exists checks. The Word merge and the plain copy in CreateFile both read
        ''' the version file from here.
        ''' </summary>
        Private ReadOnly Property LatestVersionFileOnDisk() As FileInfo
            Get
                Return New FileInfo($"{CombinePath(My.DirectoryPaths.UserInstanceDocuments.FullName, $"{LatestVersionGUID.ToString}{m_sFileExtension}")}")
            End Get
        End Property

        ''' <summary>
        ''' The DocumentVersions child whose DocumentVersionId equals LatestDocumentVersionId,
        ''' chosen in PopulateInfo. It is Nothing when no child matches.
        ''' </summary>
        Private Property LatestVersionXML As Xml.Linq.XElement

        ''' <summary>
        ''' Read from the MissingInDocs attribute of the latest version. When it is True,
        ''' DownloadFromServer does not download and shows a warning instead.
        ''' </summary>
        Private Property MissingConversionFile As Boolean = False

        Public ReadOnly Property Name() As String
            Get
                Return m_sName
            End Get
        End Property

        Public ReadOnly Property WordMergeFilePath() As String
            Get
                Return m_sWordMergeFileNamePath
            End Get
        End Property

        ''' <summary>
        ''' Returns the parsed document XML once its BaseVersion is at least the requested one, and
        ''' otherwise downloads and reloads it.
        ''' </summary>
        Private Function GetDocumentXML() As Xml.Linq.XElement
            Dim sDocListBaseVersion As String
            Dim bShouldWeDownloadTheDocumentXMLFile As Boolean = True
            ' Static, so the count survives between calls on the same instance and across the
            ' recursive reloads. The fifth call without a satisfying file throws, the catch below
            ' handles it, and Nothing is returned. Only a successful check resets the count to
            ' zero.
            Static lAttempts As Integer = 0
            Dim oDocumentXML As Xml.Linq.XElement = Nothing
            Try
                lAttempts += 1
                If lAttempts >= 5 Then
                    Throw New BrilaTroException("We have attempted to load the Document XML 5 times without success.")
                Else
                    oDocumentXML = LoadDocumentXML()
                    If Not IsNothing(oDocumentXML) Then
                        sDocListBaseVersion = oDocumentXML.<Version>.<BaseVersion>.Value
                        ' A missing or non-numeric BaseVersion keeps the download flag set, so the
                        ' file is fetched again. For example, with 7 requested, a cached 7 or 8
                        ' skips the download, while a cached 6 downloads and reloads.
                        If Not String.IsNullOrEmpty(sDocListBaseVersion) AndAlso IsNumeric(sDocListBaseVersion) Then
                            If m_sDocListBaseVersion <= CDbl(sDocListBaseVersion) Then
                                bShouldWeDownloadTheDocumentXMLFile = False
                            End If
                        End If

                        If bShouldWeDownloadTheDocumentXMLFile = False Then
                            'if we do NOT need to download the file then exit out of this routing
                            lAttempts = 0
                            ' Exit Try jumps straight to the Return, handing back the XML that was
                            ' just loaded.
                            Exit Try
                        Else
                            'We need to download the updated Document XML file
                            DownloadDocumentXML()
                            ' Recursion reloads the fresh file and checks it again. The innermost
                            ' successful result is passed back up, or Nothing once the attempt
                            ' limit is reached.
                            oDocumentXML = GetDocumentXML()
                        End If


                    End If

                End If
            Catch ex As Exception
                _logger.Error(ex)
                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            ' Nothing when loading failed or the attempt limit was hit. PopulateInfo then fails on
            ' its first element access and reports that error through its own catch.
            Return oDocumentXML
        End Function

        ''' <summary>
        '''  A document that already exists is guaranteed to be offline and not online
        ''' </summary>
        ''' <returns></returns>
        Public Function DownloadFromServer() As LEAPFunctionResult
            Dim oRequest As New LEAPRequest
            Dim eReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim ReturnMessage As String = String.Empty
            Try

                ' Presence on disk alone counts as success; an existing file is not compared
                ' against the server.
                If Exists = True Then
                    'Document has already been downloaded
                    ReturnMessage = $"File exists on machine: {LatestVersionFileOnDisk.FullName}"
                    eReturn = LEAPFunctionResult.Success
                    Exit Try
                ElseIf MissingConversionFile = True Then
                    ReturnMessage = $"File missing from converted data"
                    ' Thrown only to reach the dedicated catch below, which shows a warning
                    ' instead of an error. The result stays Failure.
                    Throw New BrilaTroFileMissingFromConvertedData
                Else
                    ' The download request's result becomes this method's result. The file is
                    ' requested by the latest version GUID, with the extension read in
                    ' PopulateInfo.
                    eReturn = oRequest.DownloadFile(m_sFileExtension, LatestVersionGUID, $"Downloading {m_sName}{m_sFileExtension} ...", LEAPRequestDownloadFileEntityTypes.Unknown)
                    ReturnMessage = "Downloaded from Server"
                End If
            Catch ex As BrilaTroFileMissingFromConvertedData
                _logger.Error(ex)
                ShowUnexpectedWarning(ex, My.AutomationSettings.ApplicationName, "")
            Catch ex As Exception
                _logger.Error(ex)
                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oRequest = Nothing
            End Try
            _logger.Debug($"DownloadFromServer: {eReturn} ({ReturnMessage})")
            Return eReturn
        End Function

        Private Function DownloadDocumentXML() As LEAPFunctionResult
            Dim oRequest As New LEAPRequest
            Dim eReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
            Try
                _logger.Debug($"Downloading the documentXML for frontend: Document recordId: {m_sRecordID.ToGUID()}")
                ' With progress turned off, an empty status text is passed.
                Dim StatusText As String = If(m_bShowProgress, $"Downloading Document Record ...", String.Empty)
                ' Any exception leaves the result as Failure, and the error is logged and shown.
                eReturn = oRequest.DownloadRecord(LEAPRequestDownloadRecordTypes.Document, m_sRecordID.ToGUID(), StatusText)
            Catch ex As Exception
                _logger.Error(ex)
                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oRequest = Nothing
            End Try

            _logger.Debug($"{NameOf(DownloadDocumentXML)}: {eReturn}")
            Return eReturn

        End Function


        Private Function LoadDocumentXML() As Xml.Linq.XElement
            Dim oDocumentXML As Xml.Linq.XElement = Nothing
            Try
                ' Downloads first when the cached file is absent, so a load is attempted even for
                ' a record never fetched before.
                If Not IsNothing(m_oDocumentXMLFile) Then
                    If Not m_oDocumentXMLFile.Exists Then
                        DownloadDocumentXML()
                    End If

                    ' A load that leaves the element Nothing is turned into an exception below, so
                    ' it is logged and shown like any other failure.
                    BrilaTro.Tools.XML.XML.LoadXMLFile(oDocumentXML, m_oDocumentXMLFile.FullName, False, 5, True)

                    If IsNothing(oDocumentXML) Then
                        Throw New BrilaTroException($"Unable to load the Document XML file ({m_oDocumentXMLFile.FullName})")
                    End If
                End If
            Catch ex As Exception
                _logger.Error(ex)
                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try
            Return oDocumentXML
        End Function

        ''' <summary>
        ''' On any failure the error is shown, and the fields not yet assigned keep their earlier
        ''' values, which start out empty.
        ''' </summary>
        Private Sub PopulateInfo()
            Dim oDocumentXML As Xml.Linq.XElement = Nothing
            Try
                If IsNothing(m_oDocumentXMLFile) Then
                    _logger.Error($"Document XML is NOTHING")
                    Exit Sub
                End If

                oDocumentXML = GetDocumentXML()
                ' If LatestDocumentVersionId matches no entry, FirstOrDefault leaves
                ' LatestVersionXML as Nothing, and the reads from it below then fail into the
                ' catch.
                LatestVersionXML = (From oRecord In oDocumentXML.<DocumentVersions>.Elements
                                     Where oRecord.<DocumentVersionId>.Value = oDocumentXML.<DocumentVersions>.<LatestDocumentVersionId>.Value).FirstOrDefault


                m_sName = oDocumentXML.<Name>.Value
                ' The display name is kept as is; only the file name used for output is sanitised.
                m_sFileName = ValidateFileName(m_sName)

                m_bLocked = (oDocumentXML.<Locked>.Value).ToBoolean

                MissingConversionFile = (LatestVersionXML.@MissingInDocs).ToBoolean


                ' The latest version's Type takes priority, and the document-level Type is the
                ' fallback. Both are lowercased.
                m_sFileExtension = LCase(LatestVersionXML.<Type>.Value)
                If String.IsNullOrEmpty(m_sFileExtension) Then
                    m_sFileExtension = LCase(oDocumentXML.<Type>.Value)
                End If
                ' Ensures exactly one leading dot: DOCX becomes .docx, .pdf stays .pdf, and an
                ' empty type becomes a lone dot.
                m_sFileExtension = IIf(m_sFileExtension.StartsWith("."), "", ".") & m_sFileExtension

            Catch ex As Exception
                _logger.Error(ex)
                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oDocumentXML = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Copies the document into the given output directory.
        ''' </summary>
        ''' <param name="oOutputDirectory">The output directory to copy the document to.</param>
        ''' <returns>Returns the created file.</returns>
        Friend Function CreateFile(oOutputDirectory As IO.DirectoryInfo, CreatePDFCpopy As Boolean) As IO.FileInfo
            ' CreatedFile stays Nothing unless every step succeeds, so Nothing is the caller's
            ' failure signal.
            Dim CreatedFile As IO.FileInfo = Nothing
            Dim eFunctionReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim PDFDocFileName As String = String.Empty

            Try
                ' Nothing is written unless the version file is present locally, either already
                ' cached or just downloaded.
                If DownloadFromServer() <> LEAPFunctionResult.Success Then
                    Exit Try
                End If

                ' The output path combines the sanitised name and the extension, using the
                ' numbered suffix option. It is stored so AttachmentFileNamePath exposes it and
                ' the Word path writes to it.
                m_sAttachmentFileNamePath = BrilaTro.Tools.FileSystem.FileSystem.ConstructFileName(oOutputDirectory.FullName, m_sFileName, m_sFileExtension, BrilaTro.Tools.FileSystem.FileSystem.FileNameSuffix.Number)
                ' The extension is stored lowercase with a dot, so it is upper-cased to match
                ' these cases. DOC, DOT, DOCX and DOCM go through the merge, and every other type
                ' is copied as is.
                Select Case m_sFileExtension.ToUpper
                    Case ".DOC", ".DOT", ".DOCX", ".DOCM"
                        ' The PDF name stays empty when no PDF copy is requested, and it is passed
                        ' on empty.
                        If CreatePDFCpopy Then
                            PDFDocFileName = BrilaTro.Tools.FileSystem.FileSystem.ConstructFileName(oOutputDirectory.FullName, m_sFileName, ".pdf", BrilaTro.Tools.FileSystem.FileSystem.FileNameSuffix.Number)
                        End If

                        If CreateMergedWordDocument(PDFDocFileName) <> LEAPFunctionResult.Success Then
                            _logger.Debug($"{NameOf(CreateMergedWordDocument)} Failed")
                            Exit Try
                        End If
                    Case Else
                        ' The copy overwrites any file already at the constructed path.
                        File.Copy(LatestVersionFileOnDisk.FullName, m_sAttachmentFileNamePath, True)
                End Select

                CreatedFile = New FileInfo(m_sAttachmentFileNamePath)
                eFunctionReturn = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex)
                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            End Try

            _logger.Debug($"{NameOf(CreateFile)}: {eFunctionReturn}")

            Return CreatedFile
        End Function

        ''' <summary>
        ''' Builds the merge data file and makes sure a Word session exists. It then has the Word
        ''' preparation routine work from the cached version file and the merge data, passing it the
        ''' attachment path and the PDF name, which may be empty.
        ''' </summary>
        Private Function CreateMergedWordDocument(sPDFDocumentName As String) As LEAPFunctionResult
            Dim oTalveRex As New TalveRexument
            Dim eFunctionReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
            Try

                ' The merge file must exist before Word is involved; if it fails, the result stays
                ' Failure.
                If CreateWordMergeFile() <> LEAPFunctionResult.Success Then : Exit Try : End If

                '------------------------------------------------------------------------
                ' Ensures there is at least one instance of Microsoft Word running
                If CaptureWordSession(DidWeOpenWord, True) <> LEAPFunctionResult.Success Then
                    _logger.Debug("Capture Word Session Failed")
                    Exit Try
                End If
                '------------------------------------------------------------------------

                BrilaTro.Tools.StatusForm.StatusFormShow("Updating document. Please Wait ...")

                '------------------------------------------------------------------------
                ' Setup the Document object with all of the objects required by this routine.
                oTalveRex.InternalGUID = Guid.NewGuid
                ' Each call gets a fresh GUID, used for both InternalGUID and CodeUnique.
                oTalveRex.CodeUnique = oTalveRex.InternalGUID.ToString
                oTalveRex.DocumentPath = LatestVersionFileOnDisk.FullName

                _logger.Debug($"Requested Document Locked flag set to: ${m_bLocked}")
                ' The lock flag comes from the Locked element of the document XML. A locked
                ' document is set as locked for editing and given a protection password.
                If m_bLocked Then
                    oTalveRex.SetLockedForEditing()
                    oTalveRex.LEAPProtectPassword = "<document-protect-password>"
                End If
                '------------------------------------------------------------------------

                _logger.Debug($"File to open: {oTalveRex.DocumentPath} (Exists: {File.Exists(oTalveRex.DocumentPath)})")
                'Wait until the document file exists
                Using WaitTimeout As New TimeOut(New TimeSpan(0, 0, 3))
                    ' Polls every 250 ms for up to 3 seconds, about twelve checks. On timeout it
                    ' logs and carries on, so PrepareWordDocument is still called.
                    Do While Not File.Exists(oTalveRex.DocumentPath)
                        Threading.Thread.Sleep(250)
                        If WaitTimeout.HasTimedOut Then
                            _logger.Debug($"We have timed out wainting for: {oTalveRex.DocumentPath}")
                            Exit Do
                        End If
                    Loop
                End Using
                '------------------------------------------------------------------------

                If WordEmailDocument.PrepareWordDocument(oTalveRex, m_sWordMergeFileNamePath, m_sAttachmentFileNamePath, sPDFDocumentName, True, False, False, False) = LEAPFunctionResult.Failure Then : Exit Try : End If
                eFunctionReturn = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex)
                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                If IsNothing(oTalveRex) = False Then
                    oTalveRex = Nothing
                End If
                ' Removes the status message on both the success and the failure paths.
                BrilaTro.Tools.StatusForm.StatusFormRemoveLastMessage()
            End Try
            _logger.Debug($"{NameOf(CreateMergedWordDocument)}: {eFunctionReturn}")
            Return eFunctionReturn
        End Function

        ''' <summary>
        ''' Writes the merge data file for the latest version. Its path is recorded in
        ''' m_sWordMergeFileNamePath, which PrepareWordDocument receives and WordMergeFilePath
        ''' exposes.
        ''' </summary>
        Private Function CreateWordMergeFile() As LEAPFunctionResult
            Dim eReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
            Dim oMergeFile As DorvoVio = Nothing


            Try


                m_sWordMergeFileNamePath = My.FilePaths.MergeFileX($"{LatestVersionGUID.ToString}").FullName
                ' If a merge file named after this version GUID already exists, a random GUID name
                ' is used instead, so the existing file is left in place.
                If File.Exists(m_sWordMergeFileNamePath) Then
                    m_sWordMergeFileNamePath = My.FilePaths.MergeFileX($"{Guid.NewGuid}").FullName
                    _logger.Debug($"MergeFile already exists on machine. New Filename {m_sWordMergeFileNamePath}")
                End If

                oMergeFile = New DorvoVio(m_sWordMergeFileNamePath)
                ' The return value is discarded; the call only reruns the base version check,
                ' which may download. LatestVersionXML is not chosen again here, so the fields
                ' come from the version picked in PopulateInfo.
                GetDocumentXML()

                'Add the LEAPUtilityField* fields to the DorvoVio.
                'Used to populate fields in the DocumentXML OR Any field in Word.
                For Index = 1 To 2
                    Dim oField As New DorvoVio.LEAPMergeField
                    oField.FieldName = $"LEAPUtilityField{Index}"
                    oField.FieldValues.Add("**Missing Field**")
                    oMergeFile.Fields.Add(oField)
                Next

                'Load the data from documentVersion XML for DocumentVersionId = currentLatestVersion
                For Each oField As Xml.Linq.XElement In LatestVersionXML.<Fields>.<Field>
                    Dim oMergeField As New DorvoVio.LEAPMergeField

                    ' Each field value is XML-escaped before it is stored in the merge file.
                    Dim sFieldValue As String = BrilaTro.Tools.XML.XML.XMLEscape(oField.<Value>.Value)
                    oMergeField.FieldName = oField.<Name>.Value
                    oMergeField.FieldValues.Add(sFieldValue)
                    oMergeFile.Fields.Add(oMergeField)

                    oMergeField = Nothing
                Next

                oMergeFile.Save(True)

                eReturn = LEAPFunctionResult.Success

            Catch ex As Exception
                _logger.Error(ex)
                ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            Finally
                oMergeFile = Nothing
            End Try

            _logger.Debug($"{NameOf(CreateWordMergeFile)}: {eReturn} ({m_sWordMergeFileNamePath})")
            Return eReturn
        End Function

        ''' <summary>
        ''' Makes a name usable as a file name by deleting the characters / \ : * ? " &lt; &gt; |.
        ''' Null or empty input gives Blank. For example, Q3: Plan? becomes Q3 Plan, while ??
        ''' becomes an empty string.
        ''' </summary>
        Private Function ValidateFileName(ByVal sName As String) As String
            Dim sFileName As String = "Blank"
            Dim sInvalidChars As String = "/\:*?""<>|"
            Try

                If Not String.IsNullOrEmpty(sName) Then
                    sFileName = sName
                End If

                For Each sChar As Char In sInvalidChars
                    sFileName = Replace(sFileName, sChar, "")
                Next

            Catch ex As Exception
                ' Errors here are only logged, not shown, and whatever was built so far is
                ' returned.
                _logger.Error(ex)
            End Try
            Return sFileName
        End Function

    End Class

End Namespace
