' Handles one automation request read from an XML file: the constructor loads the file,
' PerformAction dispatches on its Action element, and for the two PDF actions ReturnResult reports
' the outcome. ResponseXML holds the Result code and any Items it contains. ReturnResult reads
' those Items to write output records, then delivers the result as a Response_ file beside the
' request or on the console streams, depending on RequestType. Setting ErrorMessage switches the
' shared result code from 0 to -1, and later steps read that code. RequestType must be set to
' something other than None before a PDF action runs.
Imports System.IO
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro
Imports BrilaTro.My
Imports BrilaTro.[Public]
Imports BrilaTro.OfficeApplications.Excel
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.Tools

Public Class LOAUtilityRequest
    Implements IDisposable

    Private m_bDisposedValue As Boolean = False ' To detect redundant calls
    Private m_sErrorMessage As String
    Private m_oRequestFileInfo As FileInfo
    Private m_oRequestXML As XElement
    ''' <summary>
    ''' Result code reported to the caller: 0 until ErrorMessage is set, then -1; it goes into the
    ''' Result element of the response file or to standard out.
    ''' </summary>
    Private m_iResult As Integer = 0
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("LOAUtilityRequest")
    ''' <summary>
    ''' Starts as None, which ReturnResult rejects with an exception, so callers set this before a
    ''' PDF action is performed.
    ''' </summary>
    Private _RequestType As RequestedBy = RequestedBy.None
    Private _ResponseXML As XElement

    ''' <summary>
    ''' Chooses how ReturnResult delivers the outcome: FileSystem writes a Response_ file next to
    ''' the request, StandardIn writes the code to standard out and any message to standard error.
    ''' </summary>
    Public Enum RequestedBy
        None
        FileSystem
        StandardIn
    End Enum


    Public Sub New(ByVal sSourceFileNamePath As String)

        ' The response starts with Result 0; SaveResponseToDisk later replaces that value with the
        ' final code.
        ResponseXML = New XElement("LEAP_Data",
                                     New XElement("Result", m_iResult))

        'Load XML Information
        m_oRequestFileInfo = New FileInfo(sSourceFileNamePath)
        ' When the file does not exist, RequestXML stays Nothing.
        If m_oRequestFileInfo.Exists Then
            m_oRequestXML = XElement.Load(m_oRequestFileInfo.FullName)
        End If

    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeat calls do nothing further; only references are dropped, and the
        ' request file itself is left on disk.
        If Not m_bDisposedValue Then
            m_oRequestFileInfo = Nothing
            m_oRequestXML = Nothing
        End If
        m_bDisposedValue = True
    End Sub


    Public Property ErrorMessage As String
        Get
            Return m_sErrorMessage
        End Get
        Set(value As String)
            ' Any assignment, even an empty string, marks the request as failed by setting the
            ' result code to -1.
            m_sErrorMessage = value
            m_iResult = -1
        End Set
    End Property

    ReadOnly Property RequestMatterGUID As Guid
        Get
            Dim guid As New Guid

            ' Elements(...).Value yields the first MatterId's text, or Nothing when there is none.
            ' A numeric id such as 1234, an absent element, or text that Toolbox.IsGUID rejects
            ' all give Guid.Empty; only text that passes that check is parsed.
            If Not IsNothing(m_oRequestXML.Elements("MatterId").Value) Then
                If Not IsNumeric(m_oRequestXML.Elements("MatterId").Value) Then
                    If Toolbox.IsGUID(m_oRequestXML.Elements("MatterId").Value) Then
                        guid = New Guid(m_oRequestXML.Elements("MatterId").Value)
                    End If
                End If
            End If

            Return guid

        End Get
    End Property

    Public Property RequestType As RequestedBy
        Get
            Return _RequestType
        End Get
        Set(value As RequestedBy)
            _RequestType = value
        End Set
    End Property

    ReadOnly Property RequestXML As XElement
        Get
            Return m_oRequestXML
        End Get
    End Property

    Public Property ResponseXML As XElement
        Get
            Return _ResponseXML
        End Get
        Set(value As XElement)
            _ResponseXML = value
        End Set
    End Property


    Sub PerformAction()
        Dim sAction As String
        Dim oThis As LOAUtilityRequest

        _logger.Debug(m_oRequestXML.ToString())

        Try
            ' Upper-casing both sides makes the comparison ignore case. An action that matches
            ' none of the branches does nothing, but it still reaches the delete below.
            sAction = m_oRequestXML.Elements("Action").Value.ToUpper()

            ' Only the two PDF actions report back through ReturnResult; the other branches hand
            ' the request XML, and for some the file information, to other modules and report
            ' nothing here.
            If sAction = My.Resources.ACTION_PDF_DOCUMENTS.ToUpper OrElse
                  sAction = My.Resources.ACTION_PDF_MULTIPLE_DOCUMENTS.ToUpper Then
                oThis = Me
                PDFDocuments(oThis)
                ReturnResult()
            ElseIf sAction = My.Resources.ACTION_PRINT_WITH_WORD.ToUpper() Then
                Word.PrintWordDocument(m_oRequestXML)
            ElseIf sAction = My.Resources.ACTION_PREPARE_WORD_MAILING.ToUpper() Then
                WordMailings.PrepareWordMailing(m_oRequestXML, m_oRequestFileInfo)
            ElseIf sAction = My.Resources.ACTION_PREPARE_EXCEL_MAILING.ToUpper() Then
                ExcelMailings.PrepareExcelMailing(m_oRequestXML, m_oRequestFileInfo)
            ElseIf sAction = My.Resources.ACTION_COMBINE_COMMENTS_PRINT.ToUpper() Then
                Word.CombineComments(m_oRequestXML)
            ElseIf sAction = My.Resources.ACTION_CREATE_EMAIL_FROM_PRECEDENT.ToUpper() Then
                WordMailings.CreateEmailFromPrecedent(m_oRequestXML, m_oRequestFileInfo)
            ElseIf sAction = My.Resources.ACTION_CONVERT_FIELDS_TO_TEXT.ToUpper Then
                LOAUtilityCommonRequest.PerformConvertFieldsToText(m_oRequestXML, m_oRequestFileInfo)
            End If

            ' The request file is removed for every action except the two PDF ones, unrecognised
            ' actions included; it is kept if an earlier step threw, because control jumps to the
            ' handler.
            If m_oRequestXML.Elements("Action").Value.ToUpper() <> My.Resources.ACTION_PDF_DOCUMENTS.ToUpper And
                m_oRequestXML.Elements("Action").Value.ToUpper() <> My.Resources.ACTION_PDF_MULTIPLE_DOCUMENTS.ToUpper Then
                m_oRequestFileInfo.Delete()
            End If

        Catch exAll As Exception
            _logger.Error(exAll, Nothing)
            ' Errors are logged and then passed, together with this request, to the shared
            ' handler.
            mCommon.ErrorHandler(exAll, Me)
        End Try
    End Sub

    Sub ReturnResult()
        Dim oRecords As IEnumerable(Of XElement)
        Dim oResponseSet As XElement
        Dim oResponseSetItem As XElement

        Try

            ' Items are read from the response, not the request, so they must already be in
            ' ResponseXML when this runs; with none, the multiple branch writes an empty Files
            ' list and the single branch writes nothing.
            oRecords = From oRecord In ResponseXML.Elements("Items").Elements()
                       Select oRecord

            If m_oRequestXML.Elements("Action").Value.ToUpper = My.Resources.ACTION_PDF_MULTIPLE_DOCUMENTS.ToUpper Then
                ' One combined record is written, with a fresh Code_Document GUID, the request's
                ' CombinedName, and one File entry per item carrying that item's text.
                Dim oResponseRecord As New XElement("LEAP_Data",
                                            New XElement("Action", "PDF_Multiple_Documents"),
                                            New XElement("MatterId", RequestMatterGUID.ToString),
                                            New XElement("Code_Document", Guid.NewGuid.ToString),
                                            New XElement("Name", m_oRequestXML.Elements("CombinedName").Value))

                oResponseSet = New XElement(oResponseRecord)
                oResponseSetItem = New XElement(New XElement("Files", ""))
                For Each oRecord As XElement In oRecords
                    oResponseSetItem.Add(New XElement("File", oRecord.Value))
                Next

                oResponseSet.Add(oResponseSetItem)

                ' Only the first CallBack element of the request is copied into the output.
                If m_oRequestXML.Elements("CallBack").Any() Then
                    oResponseSet.Add(m_oRequestXML.Elements("CallBack").FirstOrDefault)
                End If
                BrilaTro.Tools.XML.XML.SaveXML(PublicInformation.AutomationOutputFileNamePath, oResponseSet)
            Else
                ' Nothing compared with an Integer means 0, so per-document records are written
                ' only while no error is recorded; after ErrorMessage sets -1, this block is
                ' skipped.
                If m_iResult = Nothing Then
                    For Each oRecord As XElement In oRecords
                        ' Each item becomes its own record, using its Name attribute and its text
                        ' as Current_Path; every record is saved to the same output path.
                        Dim oResponseRecord As New XElement("LEAP_Data",
                                                        New XElement("Action", "PDF_Document"),
                                                        New XElement("MatterId", RequestMatterGUID.ToString),
                                                        New XElement("Code_Document", Guid.NewGuid.ToString),
                                                        New XElement("Name", oRecord.@Name),
                                                        New XElement("Current_Path", oRecord.Value))

                        Dim oResponse As New XElement(oResponseRecord)
                        If m_oRequestXML.Elements("CallBack").Any() Then
                            oResponse.Add(m_oRequestXML.Elements("CallBack").FirstOrDefault)
                        End If
                        BrilaTro.Tools.XML.XML.SaveXML(PublicInformation.AutomationOutputFileNamePath, oResponse)
                        oResponse = Nothing
                    Next
                End If
            End If

            ' Delivery follows both branches above; with None, the exception is caught below after
            ' any output records have already been saved.
            Select Case RequestType
                Case RequestedBy.FileSystem
                    SaveResponseToDisk()
                Case RequestedBy.StandardIn
                    _logger.Debug($"Standard Out Result: {m_iResult}")
                    ' Standard out carries just the number, 0 or -1; the message goes to standard
                    ' error only when it is non-empty.
                    Console.Out.WriteLine(m_iResult)
                    If Not String.IsNullOrEmpty(m_sErrorMessage) Then
                        _logger.Debug($"Standard Error Message: {m_sErrorMessage}")
                        Console.Error.WriteLine(m_sErrorMessage)
                    End If
                Case Else
                    Throw New ApplicationException("Unknown Request Type")
            End Select

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

    Private Sub SaveResponseToDisk()
        Try
            Dim sResponseFileName As String

            ' Example: for a request file job.xml, the response is named Response_job.xml and
            ' placed in the request's folder as formatted by MakeFolderFormat.
            sResponseFileName = $"{MakeFolderFormat(m_oRequestFileInfo.Directory.ToString)}Response_{m_oRequestFileInfo.Name}"

            ResponseXML.Elements("Result").Value = m_iResult

            ' The ErrorMessage element is added only when a message was set, so a success response
            ' carries just Result and any Items.
            If Not String.IsNullOrEmpty(m_sErrorMessage) Then
                ResponseXML.Add(New XElement("ErrorMessage", m_sErrorMessage))
            End If
            BrilaTro.Tools.XML.XML.SaveXML(sResponseFileName, ResponseXML)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

#Region " IDisposable Support "

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime that this instance needs no finalization once it has been disposed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
