' Resolves a search record to a local document file and copies that file into a chosen output
' directory. The constructor stores the order and record ids and then loads the search XML,
' downloading it first if it is absent, to fill a private info object with the document version
' id, extension, name and the MissingInDocs flag. DownloadSearchFile reuses the local file when it
' still exists and otherwise downloads it. CreateCopy runs that step and then copies the file
' under the search name. Errors are logged and shown to the user instead of being thrown, so
' callers see Failure or Nothing.
Imports BrilaTro.Tools
Imports BrilaTro.Tools.BasicUtilities

Namespace Request
Friend Class Search

    ''' <summary>
    ''' Set from the MissingInDocs attribute in PopulateInfo; it stays False if PopulateInfo exits
    ''' before reaching that line.
    ''' </summary>
    Public Property MissingConversionFile As Boolean = False

    Private Property SearchInformation As SearchInfo = New SearchInfo()
    ''' <summary>
    ''' Left as Nothing until PopulateInfo passes validation; DownloadSearchFile skips its local
    ''' existence check while this is Nothing.
    ''' </summary>
    Private Property SearchFile As System.IO.FileInfo = Nothing
    Private Property SearchXMLFile As System.IO.FileInfo = Nothing
    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger

    Sub New(ByVal sOrderId As String, ByVal sRecordId As String)
        Me.SearchInformation.RecordId = sRecordId.ToGUID()
        Me.SearchInformation.OrderId = sOrderId
        ' The XML path depends on OrderId, so OrderId must be set before this line.
        Me.SearchXMLFile = My.FilePaths.SearchXML(Me.SearchInformation.OrderId)
        _logger = ElriZa.Services.Logging.LoggerFactory.Create("Search")
        ' The result is discarded, so a failed populate shows up only through the log and the
        ' error dialog.
        Me.PopulateInfo()
    End Sub

    Public Function CreateCopy(ByVal oOutputDirectory As System.IO.DirectoryInfo) As System.IO.FileInfo
        Dim eFncResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oCopyFile As System.IO.FileInfo = Nothing

        Try
            If Me.DownloadSearchFile() <> LEAPFunctionResult.Success Then
                Exit Try
            End If

            oCopyFile = New System.IO.FileInfo(FileSystem.ConstructFileName(oOutputDirectory.FullName, Me.SearchInformation.Name, Me.SearchInformation.FileExtension, FileSystem.FileNameSuffix.Number))
            ' The True argument overwrites any existing file at the target path.
            System.IO.File.Copy(Me.SearchFile.FullName, oCopyFile.FullName, True)
            eFncResult = LEAPFunctionResult.Success
        Catch expError As System.Exception
            _logger.Error(expError)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(expError, My.AutomationSettings.ApplicationName, "")
        End Try

        _logger.Debug($"CreateCopy: {eFncResult}")
        ' Callers get Nothing when the download step does not return Success.
        Return oCopyFile
    End Function

    Public Function DownloadSearchFile() As LEAPFunctionResult
        Dim sResultMsg As String = String.Empty
        Dim oRequester As LEAPRequest = New LEAPRequest()
        Dim eFncResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If Not IsNothing(Me.SearchFile) Then
                ' File has already been downloaded
                Me.SearchFile.Refresh()

                ' Refresh was called first because FileInfo caches Exists; a file deleted since
                ' the last check falls through to a new download.
                If Me.SearchFile.Exists Then
                    sResultMsg = "File exists on machine: " & Me.SearchFile.FullName
                    eFncResult = LEAPFunctionResult.Success
                    Exit Try
                End If
            End If

            ' Download file if not exists or not set
            eFncResult = oRequester.DownloadFile(Me.SearchInformation.FileExtension, Me.SearchInformation.DocumentVersionId.ToGUID(), $"Downloading {Me.SearchInformation.Name} ...", LEAPRequestDownloadFileEntityTypes.Unknown)
            sResultMsg = "Downloaded from Server"
        Catch expError As System.Exception
            _logger.Error(expError)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(expError, My.AutomationSettings.ApplicationName, "")
        Finally
            oRequester = Nothing
        End Try

        _logger.Debug($"DownloadSearchFile: {eFncResult} ({sResultMsg})")
        Return eFncResult
    End Function

    Private Function DownloadSearchXML() As LEAPFunctionResult
        Dim oRequester As LEAPRequest = New LEAPRequest()
        Dim eFncResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            eFncResult = oRequester.DownloadRecord(LEAPRequestDownloadRecordTypes.Search, Me.SearchInformation.RecordId, "Downloading Search Record ...")
        Catch expError As System.Exception
            ' This is rethrown as a BrilaTroException and is shown to the user by the handler in
            ' PopulateInfo.
            Throw New BrilaTroException(expError.Message)
        Finally
            oRequester = Nothing
        End Try

        _logger.Debug($"DownloadSearchXML: {eFncResult}")
        Return eFncResult
    End Function

    Private Function PopulateInfo() As LEAPFunctionResult
        Dim eFncResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oSearchXMLNode As System.Xml.Linq.XElement = Nothing

        Try
            If String.IsNullOrEmpty(Me.SearchInformation.OrderId) Then Exit Try

            If Not Me.SearchXMLFile.Exists Then
                ' Exists was cached when the FileInfo was built, so it is refreshed and checked
                ' again before falling back to a download.
                Me.SearchXMLFile.Refresh()
                ' AndAlso calls DownloadSearchXML only when the file is still missing; any
                ' exception it throws is caught by this method's handler.
                If Me.SearchXMLFile.Exists = False AndAlso Me.DownloadSearchXML() <> LEAPFunctionResult.Success Then
                    Exit Try
                End If
            End If

            If XML.LoadXMLFile(oSearchXMLNode, Me.SearchXMLFile.FullName, False, 5, True) <> LEAPFunctionResult.Success Then Exit Try

            With Me.SearchInformation
                ' The axis Value returns the first matching element's value, or Nothing when there
                ' is none, so only the first File entry is used.
                .DocumentVersionId = oSearchXMLNode.<Files>.<File>.<DocumentVersionId>.Value
                .FileExtension = oSearchXMLNode.<Files>.<File>.<Type>.Value

                .Name = FileSystem.RemoveInvalidCharsFromFilename(oSearchXMLNode.<Name>.Value, "+"c)
                Me.MissingConversionFile = ToBoolean(oSearchXMLNode.<Files>.<File>.@MissingInDocs)

                'Validation
                If String.IsNullOrEmpty(.DocumentVersionId) Or
                    String.IsNullOrEmpty(.FileExtension) Or
                    String.IsNullOrEmpty(.Name) Then
                    ' Exiting here leaves SearchFile as Nothing and the result as Failure.
                    Exit Try
                End If

                ' Ensures a single leading dot, for example "pdf" becomes ".pdf" while ".pdf"
                ' stays unchanged.
                .FileExtension = IIf(.FileExtension.StartsWith("."), "", ".") & .FileExtension
                ' For example, a version id "abc" with ".pdf" gives UserInstanceDocuments\abc.pdf,
                ' the path DownloadSearchFile checks before downloading.
                Me.SearchFile = New System.IO.FileInfo(CombinePath(My.DirectoryPaths.UserInstanceDocuments.FullName, .DocumentVersionId & .FileExtension))
            End With

            eFncResult = LEAPFunctionResult.Success
        Catch expError As System.Exception
            _logger.Error(expError)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(expError, My.AutomationSettings.ApplicationName, "")
        Finally
            oSearchXMLNode = Nothing
        End Try

        _logger.Debug($"PopulateInfo: {eFncResult}")
        Return eFncResult
    End Function

    ''' <summary>
    ''' Holds the state shared by all methods: the ids from the constructor plus the values read
    ''' from the search XML.
    ''' </summary>
    Private Class SearchInfo
        Public Property DocumentVersionId As String
        Public Property FileExtension As String
        Public Property OrderId As String
        Public Property Name As String
        Public Property RecordId As System.Guid

        Public Sub New()
        End Sub
    End Class

End Class
End Namespace
