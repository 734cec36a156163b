' Binds a Word document to an XML file of invoice data and redraws the document's bill regions
' from that data. The constructor captures the active document and registers three data regions.
' DataFileInfo and DataXML then locate, load and repair the XML on first use, and keep it cached
' until CaptureCurrentDocument sees a different document. UpdateData is the main path: it
' refreshes each region's XML slice, writes top-level values into document variables, redraws the
' regions and may draw the footer image through InsertRapidPay, then updates fields, restores the
' cursor and autofits tables. LWBShowTableEditor runs that path around a dialog whose choices are
' written back into the XML. In precedent mode, sample data from resources is used and nothing is
' saved to disk.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Imports LanmeVo.mCommon
Imports LanmeVo.WordCustomPart

Imports Microsoft.Office.Interop

Imports Word = Microsoft.Office.Interop.Word

Partial Public Class Wordbill
    ''' <summary>
    ''' Names of the document variables behind FormatTotalRow and AutoFitConents, so these two
    ''' settings are stored inside the Word document rather than in the XML data file.
    ''' </summary>
    Private Const VARIABLE_NAME_HIGHLIGHT_TOTAL_ROW As String = "Highlight Total Row"
    Private Const VARIABLE_NAME_AUTO_FIT_CONTENTS As String = "AutoFit Contents"

    Private Const BOOKMARK_NAME_RAPIDPAY As String = "RapidPayBookmark"
    ''' <summary>
    ''' Table ID that ClearFirstPageFooter matches when it deletes the drawn table from the
    ''' first-page footer.
    ''' </summary>
    Private Const TABLE_ID_RAPIDPAY As String = "RapidPayTable"

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of Wordbill).AddApplicationName("LWB")

    Private m_oDataFileInfo As IO.FileInfo = Nothing
    Private m_oDataXML As XElement = Nothing
    Private m_oDirectoryAppData As IO.DirectoryInfo = Nothing
    Private m_oDirectoryData As IO.DirectoryInfo = Nothing
    Private m_oDirectoryTemp As IO.DirectoryInfo = Nothing
    ''' <summary>
    ''' Fields returned by CaptureAndClearDocumentVariables at the start of UpdateData; the Finally
    ''' block of UpdateData updates each one after the regions are redrawn.
    ''' </summary>
    Private m_oDocumentVariables As List(Of Word.Field) = Nothing
    Private m_oLoggingDirectory As IO.DirectoryInfo = Nothing
    Private m_oWordApplication As Word.Application = Nothing
    Private m_oWordDocument As Word.Document = Nothing
    Private RapidPayBookmarkExistingRange As Word.Range = Nothing
    ''' <summary>
    ''' Stops UpdateData from calling InsertRapidPay while it is True; ClearFirstPageFooter sets it
    ''' back to False when it deletes the footer table.
    ''' </summary>
    Private RapidPayDrawnInFooter As Boolean = False
    ''' <summary>
    ''' Filled by the constructor with three regions in a fixed order; UpdateData,
    ''' AutoFitTableContents and RefreshDataRegionsData all walk this list, so that order is the
    ''' order in which regions are processed.
    ''' </summary>
    Public Property DataRegions() As New List(Of WordBillDataRegion)
    ''' <summary>
    ''' Character offset of the selection start, saved by CursorPositonCapture so the caret can be
    ''' put back after Word operations move the selection.
    ''' </summary>
    Private _CursorPosition As Long
    Private Property CursorPosition As Long
        Get
            Return _CursorPosition
        End Get
        Set(value As Long)
            _CursorPosition = value
        End Set
    End Property

    Private _IsUsingHTMLRapidPay As Boolean = False
    Private Property IsUsingHTMLRapidPay As Boolean
        Get
            Return _IsUsingHTMLRapidPay
        End Get
        Set(value As Boolean)
            _IsUsingHTMLRapidPay = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the document variable on every access and returns False when it is absent; setting it
    ''' writes into WordDocument, so CaptureCurrentDocument must have run first.
    ''' </summary>
    Public Property FormatTotalRow As Boolean
        Get
            Return ToBoolean(mDocumentVariables.DocumentVariableGet(WordDocument, VARIABLE_NAME_HIGHLIGHT_TOTAL_ROW, False.ToString))
        End Get
        Set(value As Boolean)
            mDocumentVariables.DocumentVariableSet(WordDocument, VARIABLE_NAME_HIGHLIGHT_TOTAL_ROW, value.ToString)
        End Set
    End Property

    Public Property AutoFitConents As Boolean
        Get
            Return ToBoolean(mDocumentVariables.DocumentVariableGet(WordDocument, VARIABLE_NAME_AUTO_FIT_CONTENTS, False.ToString))
        End Get
        Set(value As Boolean)
            mDocumentVariables.DocumentVariableSet(WordDocument, VARIABLE_NAME_AUTO_FIT_CONTENTS, value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Stays x86 unless the constructor's isHost64Bitness flag is True;
    ''' InsertNewRapidpayPlaceholder hands it to RapidpayPlaceholder.
    ''' </summary>
    Private bitness As OfficeBitness = OfficeBitness.x86
    Public Enum OfficeBitness
        unknown = 0
        x86
        x64
    End Enum

    ''' <summary>
    ''' Registers the app-domain handler first, so failures during setup are reported. It then
    ''' rejects a missing Word application or data directory, creates the directory if needed and
    ''' captures the active document. The regions are added only after that, and each receives this
    ''' instance.
    ''' </summary>
    Public Sub New(ByVal oWordApplication As Word.Application, ByVal oDataDirectory As IO.DirectoryInfo, Optional isHost64Bitness As Boolean = False)
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
        My.Debug.DetermineDebugMode()
        If IsNothing(oWordApplication) Then Throw New DalteBexbillException("Word Application object is Nothing")
        If IsNothing(oDataDirectory) Then Throw New DalteBexbillException("CDE object is Nothing")

        If isHost64Bitness = True Then bitness = OfficeBitness.x64

        m_oWordApplication = oWordApplication
        m_oDirectoryData = oDataDirectory
        ' Refresh makes Exists reflect the disk now, not the state cached when the DirectoryInfo
        ' was built.
        m_oDirectoryData.Refresh()
        If m_oDirectoryData.Exists = False Then
            m_oDirectoryData.Create()
        End If
        CaptureCurrentDocument()

        DataRegions.Add(New WordBillDataRegion(Me, "LEAPWordbillData"))
        DataRegions.Add(New WordBillDataRegion(Me, "LEAPWordbillFeeSummary"))
        DataRegions.Add(New WordBillDataRegion(Me, "LEAPWordbillSectionSummary"))
    End Sub

    ''' <summary>
    ''' Stores the current cursor position
    ''' </summary>
    Private Sub CursorPositonCapture()
        CursorPosition = m_oWordApplication.Selection.Range.Start
    End Sub
    ''' <summary>
    ''' Updates the screen with the cursor position from the current Word document
    ''' </summary>
    Private Sub CursorPositonRestore()
        Try
            ' A collapsed range at the saved offset places the caret without selecting text; if
            ' the offset is no longer valid, for example after the document shrank, the error is
            ' only logged and the caret stays where it is.
            Dim r As Word.Range = m_oWordDocument.Range(CursorPosition, CursorPosition)
            r.Select()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a Section_Summary element with a fresh GUID attribute, the print column template from
    ''' CreateSectionSummaryBasis and one Item per child of Invoice_DisplayItems, then appends it to
    ''' the data and saves. It runs from the DataXML getter once m_oDataXML is loaded, so it works
    ''' on that field directly.
    ''' </summary>
    Private Sub CreateSectionSummary()
        Dim oNewSummary As New XElement(XName.Get("Section_Summary"))
        oNewSummary.Add(New XAttribute(XName.Get("GUID"), Guid.NewGuid.ToString))
        oNewSummary.Add("")
        Dim oXML As New XElement(oNewSummary)

        Try
            CreateSectionSummaryBasis(oXML)

            For Each oSectionCategory As XElement In m_oDataXML.Elements("Invoice_DisplayItems").Elements
                ' Each Item holds the category's child elements except Print_Columns, Group and
                ' nested Item elements. Example: a category with Description, Total_Amount_IncTax
                ' and Group children yields an Item with only Description and Total_Amount_IncTax.
                oXML.Add(New XElement("Item", oSectionCategory.Elements.Where(Function(oRecord) oRecord.Name <> "Print_Columns" And oRecord.Name <> "Group" And oRecord.Name <> "Item")))
            Next

            m_oDataXML.Add(oXML)

            ' In precedent mode SaveData writes nothing, so the new summary exists only in memory.
            SaveData()
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts from the AU print column template and swaps in the UK one when ConnectedToUKServer is
    ''' True. For each column it finds the first element anywhere in the data that has the matching
    ''' name and a ColTitle attribute, and copies that element's attributes onto the template
    ''' column; a column with no match keeps its template values.
    ''' </summary>
    Private Sub CreateSectionSummaryBasis(ByRef oXML As XElement)
        Dim oPTR As New XElement(XElement.Parse(My.Resources.AUSectionSummaryPrintColumns))

        Try
            If ConnectedToUKServer() Then
                oPTR = XElement.Parse(My.Resources.UKSectionSummaryPrintColumns)
            End If

            For Each xPTR As XElement In oPTR.Elements
                'Write the new values.  This is the target value.
                Dim sColName As String = String.Empty

                ' The template's total columns are named differently from the data's. Example:
                ' column Total_Tax is matched against the first Total_Amount_Tax element that
                ' carries ColTitle, while a column such as Description is matched by its own name.
                Select Case xPTR.Name
                    Case "Total_ExTax"
                        sColName = "Total_Amount_ExTax"

                    Case "Total_Tax"
                        sColName = "Total_Amount_Tax"

                    Case "Total_IncTax"
                        sColName = "Total_Amount_IncTax"

                    Case Else
                        sColName = xPTR.Name.ToString

                End Select

                Dim o As XElement = (From oRecord In m_oDataXML.Elements.DescendantsAndSelf
                                     Where oRecord.Name = sColName And Not IsNothing(oRecord.@ColTitle)).FirstOrDefault

                If Not IsNothing(o) Then
                    UpdateValues(xPTR, o)
                End If

                o = Nothing
            Next

            oXML.Add(oPTR)
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        Finally
            oPTR = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Copies an attribute only when both elements have it. A template column without Format still
    ''' has none afterwards, even if the source has one, and a source missing ListTitle leaves the
    ''' template's ListTitle unchanged.
    ''' </summary>
    Private Sub UpdateValues(ByRef oElement As XElement, oCopyElement As XElement)
        Try
            If Not IsNothing(oElement.@ColTitle) And Not IsNothing(oCopyElement.@ColTitle) Then _
                oElement.@ColTitle = oCopyElement.@ColTitle
            If Not IsNothing(oElement.@ListTitle) And Not IsNothing(oCopyElement.@ListTitle) Then _
                oElement.@ListTitle = oCopyElement.@ListTitle
            If Not IsNothing(oElement.@Format) And Not IsNothing(oCopyElement.@Format) Then _
                oElement.@Format = oCopyElement.@Format
            If Not IsNothing(oElement.@DataType) And Not IsNothing(oCopyElement.@DataType) Then _
                oElement.@DataType = oCopyElement.@DataType
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the data file once per document and caches it. The file name comes from a unique
    ''' code read from the active document; for example, code abc gives Wordbill_abc.xml in the data
    ''' directory. An empty code or a missing file is logged and shown to the user. When only the
    ''' file is missing, the FileInfo is already cached, so it is still returned and callers must
    ''' check Exists, as DataXML does.
    ''' </summary>
    Public ReadOnly Property DataFileInfo As IO.FileInfo
        Get
            Dim sDocGUID As String = String.Empty
            Dim sFileName As String = String.Empty

            Try
                If Not IsNothing(m_oDataFileInfo) Then Exit Try

                sDocGUID = ReadElementValueUsingDocument(m_oWordApplication.ActiveDocument, "LEAPUniqueCode")
                If String.IsNullOrEmpty(sDocGUID) Then Throw New DalteBexbillException("LEAP Document GUID is empty")
                sFileName = IO.Path.Combine(m_oDirectoryData.FullName, String.Format("Wordbill_{0}.xml", sDocGUID))

                m_oDataFileInfo = New IO.FileInfo(sFileName)
                If m_oDataFileInfo.Exists = False Then Throw New IO.FileNotFoundException(String.Format("Unable to locate the Accounting Data ({0})", m_oDataFileInfo.FullName))
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
            End Try

            Return m_oDataFileInfo
        End Get
    End Property
    ''' <summary>
    ''' Returns the cached data. On first use it loads the resource sample for the server region in
    ''' precedent mode, or DataFileInfo otherwise. Only a fresh load then adds GUID attributes to
    ''' display item categories and fee summaries that lack one, and builds a Section_Summary when
    ''' none exists. Errors are logged and shown, and Nothing is returned when no data could be
    ''' loaded, so callers test for Nothing.
    ''' </summary>
    Friend ReadOnly Property DataXML() As XElement
        Get
            Try
                If Not IsNothing(m_oDataXML) Then Exit Try
                If ModifyingPrecedent Then
                    If ConnectedToUKServer() Then
                        m_oDataXML = XElement.Parse(My.Resources.UKSampleData)
                    Else
                        m_oDataXML = XElement.Parse(My.Resources.AUSampleData)
                    End If
                Else
                    If IsNothing(DataFileInfo) Then Exit Try
                    If DataFileInfo.Exists = False Then Exit Try

                    m_oDataXML = XElement.Load(m_oDataFileInfo.FullName)
                End If

                ' Create a new GUID for any Invoice Items that do not have one
                For Each oInvoiceCategory As XElement In m_oDataXML.Elements("Invoice_DisplayItems").Elements
                    ' When the category has an InvoiceItem_GUID child, that value becomes its GUID
                    ' attribute so the two agree; otherwise a new GUID is made. An existing GUID
                    ' attribute is never overwritten.
                    Dim sGUID As String = oInvoiceCategory.<InvoiceItem_GUID>.Value
                    If String.IsNullOrEmpty(sGUID) Then
                        sGUID = Guid.NewGuid.ToString
                    End If

                    If String.IsNullOrEmpty(oInvoiceCategory.@GUID) Then
                        oInvoiceCategory.@GUID = sGUID
                    End If
                Next

                For Each oFeeSummary As XElement In m_oDataXML.Elements.Where(Function(oRecord) oRecord.Name = XName.Get("Invoice_FeeSummary"))
                    If String.IsNullOrEmpty(oFeeSummary.@GUID) Then
                        oFeeSummary.@GUID = Guid.NewGuid.ToString
                    End If
                Next

                ' Outside precedent mode, creating the summary also saves the data file, so the
                ' first load of a file without one writes it back to disk.
                If m_oDataXML.Elements.Where(Function(oRecord) oRecord.Name = XName.Get("Section_Summary")).Count = 0 Then
                    CreateSectionSummary()
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
                ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
            End Try

            Return m_oDataXML
        End Get
    End Property

    Friend ReadOnly Property DirectoryPathAppData As IO.DirectoryInfo
        Get
            If IsNothing(m_oDirectoryAppData) Then
                ' Builds the path from %AppData% plus the company name and application title in
                ' the assembly info; the directory is created again on any access if it has gone
                ' missing.
                Dim sDirectoryName As String = IO.Path.Combine(Environ("AppData"), String.Format("{0}\{1}", My.Application.Info.CompanyName, My.Application.Info.Title))
                m_oDirectoryAppData = New IO.DirectoryInfo(sDirectoryName)
                _logger.Debug("AppData Directory: " & m_oDirectoryAppData.FullName)
            End If

            m_oDirectoryAppData.Refresh()
            If m_oDirectoryAppData.Exists = False Then m_oDirectoryAppData.Create()

            Return m_oDirectoryAppData
        End Get
    End Property

    Public ReadOnly Property LoggingDirectory As IO.DirectoryInfo
        Get
            If IsNothing(m_oLoggingDirectory) Then
                ' The folder name is the day and short month name at first access, with no year.
                ' The same folder is therefore reused every year, and an instance that runs past
                ' midnight keeps logging to the first day's folder.
                Dim sDirectoryName As String = IO.Path.Combine(DirectoryPathAppData.FullName, String.Format("{0}\{1}", "Logging", Now.ToString("dd-MMM")))
                m_oLoggingDirectory = New IO.DirectoryInfo(sDirectoryName)
                _logger.Debug("Logging Directory: " & m_oLoggingDirectory.FullName)
            End If

            m_oLoggingDirectory.Refresh()
            If m_oLoggingDirectory.Exists = False Then m_oLoggingDirectory.Create()

            Return m_oLoggingDirectory
        End Get
    End Property

    ''' <summary>
    ''' Set by CaptureCurrentDocument from the document's precedent flag; DataXML, SaveData and
    ''' LWBShowTableEditor read it to use sample data and skip saving.
    ''' </summary>
    Public Property ModifyingPrecedent() As Boolean

    Friend ReadOnly Property WordApplication As Word.Application
        Get
            Return m_oWordApplication
        End Get
    End Property
    Friend ReadOnly Property WordDocument As Word.Document
        Get
            Return m_oWordDocument
        End Get
    End Property

    ''' <summary>
    ''' True only when the data has a RapidPay_FooterHTML element whose first occurrence has
    ''' non-empty text; UpdateData then skips InsertRapidPay. Reading DataXML here can trigger the
    ''' data load.
    ''' </summary>
    Friend ReadOnly Property UseNewRapidPay As Boolean
        Get
            Dim bNewRapidPay As Boolean = False

            If Not IsNothing(DataXML) Then
                If DataXML.Elements("RapidPay_FooterHTML").Any Then
                    If Not String.IsNullOrEmpty(DataXML.<RapidPay_FooterHTML>.Value) Then
                        bNewRapidPay = True
                    End If
                End If
            End If

            Return bNewRapidPay
        End Get
    End Property

    ''' <summary>
    ''' Makes the active document current and reads its precedent flag; a precedent also gets
    ''' EnsureZendaLiotyleExists. The cached data and file info are kept only when the previous
    ''' document has the same full name and data is present. Otherwise both caches are cleared, so
    ''' the next DataXML access loads the new document's file.
    ''' </summary>
    Private Sub CaptureCurrentDocument()
        Try
            Dim oPreviousDocument As Word.Document = m_oWordDocument
            Dim sIsPrecedent As String = Nothing

            m_oWordDocument = m_oWordApplication.ActiveDocument

            sIsPrecedent = ToBoolean(ReadElementValueUsingDocument(m_oWordDocument, "LEAPIsPrecedent"))
            If Not String.IsNullOrEmpty(sIsPrecedent) Then
                ModifyingPrecedent = ToBoolean(sIsPrecedent)

                If ModifyingPrecedent Then
                    EnsureZendaLiotyleExists()
                End If
            Else
                ModifyingPrecedent = False
            End If

            If Not IsNothing(oPreviousDocument) And Not IsNothing(m_oWordDocument) Then
                If oPreviousDocument.FullName = m_oWordDocument.FullName Then
                    If Not String.IsNullOrEmpty(DataXML) Then
                        Exit Try
                    End If
                End If
            End If

            m_oDataXML = Nothing
            m_oDataFileInfo = Nothing
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

    ''' <summary>
    ''' Tests the first table in the current selection; Word collections are indexed from one.
    ''' </summary>
    Public Function LWBIsWordBillTable() As Boolean
        Return IsWordBillTable(m_oWordApplication.Selection.Tables(1))
    End Function

    ''' <summary>
    ''' Redraws the document first so the editor starts from current data. It then saves each
    ''' region's table formatting before the dialog opens, capturing and restoring the cursor around
    ''' that save so the caret ends where the user left it. Nothing happens when no region is in the
    ''' document.
    ''' </summary>
    Public Sub LWBShowTableEditor()
        Try
            CaptureCurrentDocument()

            If IsNothing(DataXML) Then Exit Try

            If (From oRecord As WordBillDataRegion In DataRegions
                Where oRecord.IsInDocument).Count = 0 Then

                MsgBox(My.Resources.MessageNoTables, MsgBoxStyle.Exclamation, My.Application.Info.Title)
                Exit Try
            End If
            LWBUpdateData()

            'Show the table editor
            Using fUpdateForm As New fTableEditor
                CursorPositonCapture()
                For Each oRegion As WordBillDataRegion In DataRegions
                    oRegion.SaveTablesFormatting()
                Next
                CursorPositonRestore()

                If fUpdateForm.LoadData(Me) <> LEAPFunctionResult.Success Then
                    Exit Sub
                End If

                If fUpdateForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ' The tab pages write the user's selections into DataXML, which is then saved
                    ' to the data file unless in precedent mode.
                    UpdateXMLWithUserSelections(fUpdateForm.tabSections)

                    If ModifyingPrecedent = False Then
                        mXML.SaveXML(Me.DataFileInfo.FullName, Me.DataXML)
                    End If

                    ' False keeps the regions from saving table formatting again, since it was
                    ' saved just before the dialog opened.
                    LWBUpdateData(False)

                End If
            End Using
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        Finally
            CursorPositonRestore()
        End Try
    End Sub

    ''' <summary>
    ''' Only the three header story types count; footers and the main text return False, so a
    ''' placeholder may go in a footer.
    ''' </summary>
    Public Function IsRangeInHeader(oRange As Word.Range) As Boolean
        Dim bReturn As Boolean = False

        Select Case oRange.StoryType
            Case Word.WdStoryType.wdEvenPagesHeaderStory
                bReturn = True

            Case Word.WdStoryType.wdFirstPageHeaderStory
                bReturn = True

            Case Word.WdStoryType.wdPrimaryHeaderStory
                bReturn = True

            Case Else
                bReturn = False
        End Select

        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts a placeholder at the selection, or refuses with a message when the selection is
    ''' inside a table or a header; the host bitness is handed to RapidpayPlaceholder.
    ''' </summary>
    Public Sub InsertNewRapidpayPlaceholder()
        Dim oTargetRange As Word.Range = Nothing
        Try
            oTargetRange = WordApplication.Selection.Range

            If oTargetRange Is Nothing Then Exit Try

            If oTargetRange.Tables.Count <> 0 Then
                MsgBox("RapidPay reference cannot be used within a table. Please select an alternate location and try again.", vbInformation, My.Application.Info.Title)
                Exit Try
            End If

            If IsRangeInHeader(oTargetRange) Then
                MsgBox("RapidPay reference cannot be used within the header of the document. Please select an alternate location and try again.", vbInformation, My.Application.Info.Title)
                Exit Try
            End If

            Dim oRapidPayPlaceholder As IRapidpayPlaceholder = New RapidpayPlaceholder(bitness)
            oRapidPayPlaceholder.InsertReferencePlaceholder(m_oWordDocument, oTargetRange)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        Finally
            oTargetRange = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Looks only at the first-page footer of section 1 and deletes each table whose ID is
    ''' TABLE_ID_RAPIDPAY, clearing RapidPayDrawnInFooter. Tables are read through Object so their
    ''' ID is late bound.
    ''' </summary>
    Private Sub ClearFirstPageFooter()
        Dim oTables As Word.Tables = Nothing

        Try
            oTables = m_oWordDocument.Sections(1).Footers(Word.WdHeaderFooterIndex.wdHeaderFooterFirstPage).Range.Tables

            If oTables.Count >= 1 Then

                For Each oTable As Object In oTables
                    If oTable.ID = TABLE_ID_RAPIDPAY Then
                        oTable.Delete()
                        RapidPayDrawnInFooter = False
                    End If
                Next
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

    ''' <summary>
    ''' Redraws every region, because UpdateData treats an empty bookmark name as matching all
    ''' regions.
    ''' </summary>
    Public Sub LWBUpdateData(Optional ByVal bSaveTableFormatting As Boolean = True)
        UpdateData("", bSaveTableFormatting)
    End Sub

    ''' <summary>
    ''' In precedent mode it returns Failure without writing. Otherwise it returns the result of
    ''' SaveXML on the cached file, so DataFileInfo must have been resolved first.
    ''' </summary>
    Public Function SaveData() As LEAPFunctionResult
        Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            If ModifyingPrecedent Then Exit Try
            oReturn = mXML.SaveXML(m_oDataFileInfo.FullName, m_oDataXML)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        Return oReturn
    End Function
    Private Sub UpdateHeaderInformation(ByRef oDocument As Word.Document)
        Try
            For Each oRecord As XElement In (From oElement As XElement In DataXML.Elements
                                             Where oElement.Name <> "Invoice_DisplayItems")

                ' Each top-level element except Invoice_DisplayItems becomes a document variable
                ' named LOWBF_ and the element name, as the bill fields read it. Its value is the
                ' element's full text, including all descendant text.
                DocumentVariableSet(oDocument, FIELD_PREFIX & oRecord.Name.ToString, oRecord.Value.ToString)
            Next
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try
    End Sub

    ''' <summary>
    ''' Every control on every tab page is taken as a ucTableFields. The first control that reports
    ''' a failure stops the loop, and the XML changes from earlier controls stay in place. A control
    ''' of another type raises a cast error, which is rethrown wrapped.
    ''' </summary>
    Private Sub UpdateXMLWithUserSelections(ByVal oTabSections As TabControl)
        Try
            For Each oTabPages As TabPage In oTabSections.TabPages
                For Each oTableControl As ucTableFields In oTabPages.Controls
                    If oTableControl.IsLoaded Then
                        If oTableControl.SaveUserSelections(Me.DataXML) <> LEAPFunctionResult.Success Then
                            Exit Sub
                        End If
                    End If
                Next
            Next

        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hooked to the app domain by the constructor; hands the exception to ErrorHandler with True.
    ''' </summary>
    Public Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal args As System.UnhandledExceptionEventArgs)
        ErrorHandler(args.ExceptionObject, True)
    End Sub

    ''' <summary>
    ''' Redraws the region named by sRegionBookmarkName, or every region when the name is empty. The
    ''' order of steps matters: region data is refreshed from the XML before drawing, and document
    ''' variables are captured and cleared before header values are written. Fields are updated in
    ''' the Finally block, so the document is refreshed even when drawing fails. Screen updating is
    ''' off during the work and back on before autofit.
    ''' </summary>
    Friend Sub UpdateData(ByVal sRegionBookmarkName As String, ByVal bSaveTableFormatting As Boolean)
        Dim oSelection As Word.Selection = Nothing
        oSelection = m_oWordApplication.Selection

        Dim oStopWatch As Stopwatch = Stopwatch.StartNew

        Try
            CaptureCurrentDocument()

            If IsNothing(DataXML) Then
                _logger.Debug("The data object is nothing")
                Exit Try
            End If

            CursorPositonCapture()
            'Update the XML object with the latest data if available
            RefreshDataRegionsData()

            m_oWordApplication.ScreenUpdating = False
            ' In debug mode screen updating is turned back on, so each drawing step shows on
            ' screen.
            If My.Debug.ShowScreenUpdating Then
                With m_oWordApplication
                    .ScreenUpdating = True
                    .ScreenRefresh()
                End With
            End If

            m_oDocumentVariables = CaptureAndClearDocumentVariables(m_oWordDocument)
            UpdateHeaderInformation(m_oWordDocument)

            For Each oRegion As WordBillDataRegion In DataRegions
                If sRegionBookmarkName = oRegion.BookmarkName Or
                String.IsNullOrEmpty(sRegionBookmarkName) Then

                    oRegion.InsertRegionDocument(bSaveTableFormatting)
                End If
            Next

            ' InsertRapidPay runs only when there is no footer HTML, RapidPay_Ref is non-empty,
            ' RapidPay_UseOfficeFooters is exactly "1" and RapidPayDrawnInFooter is False.
            If UseNewRapidPay = False Then
                If Not String.IsNullOrEmpty(DataXML.<RapidPay_Ref>.Value) And
                    DataXML.<RapidPay_UseOfficeFooters>.Value = "1" And
                    Not RapidPayDrawnInFooter Then
                    Call InsertRapidPay()
                End If
            End If

            My.Debug.SaveRangeXML(m_oWordDocument.Range, "DocumentRange.xml")
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        Finally
            If Not IsNothing(m_oWordDocument) Then
                m_oWordDocument.Fields.Update()
            End If

            ' In Word, Document.Fields holds only main-text fields, so the document variable
            ' fields captured earlier are updated one by one as well.
            If Not IsNothing(m_oDocumentVariables) Then
                For Each oField As Word.Field In m_oDocumentVariables
                    oField.Update()
                Next
            End If
        End Try

        CursorPositonRestore()

        oStopWatch.Stop()
        _logger.Debug(String.Format("UpdateData: {0}", oStopWatch.Elapsed))
        oStopWatch = Nothing

        With m_oWordApplication
            .ScreenUpdating = True
            .ScreenRefresh()
        End With

        ' Runs after screen updating is back on; it switches updating off again for its own work.
        AutoFitTableContents()
    End Sub

    ''' <summary>
    ''' Does nothing unless the document variable behind AutoFitConents reads True. Otherwise every
    ''' region table that has a Word table object gets content autofit, and screen updating is
    ''' restored in Finally even after an error.
    ''' </summary>
    Private Sub AutoFitTableContents()
        Try
            If Me.AutoFitConents = False Then Exit Try

            m_oWordApplication.ScreenUpdating = False
            For Each oRegion As WordBillDataRegion In DataRegions
                For Each oTable As WordBillTable In oRegion.Tables
                    If Not IsNothing(oTable.WordTableObject) Then
                        oTable.WordTableObject.AutoFitBehavior(Word.WdAutoFitBehavior.wdAutoFitContent)
                    End If
                Next
            Next

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        Finally
            With m_oWordApplication
                .ScreenUpdating = True
                .ScreenRefresh()
            End With
        End Try
    End Sub

    ''' <summary>
    ''' Returns Success only when DrawRapidPayImage does not report Failure; the result and elapsed
    ''' time are logged either way.
    ''' </summary>
    Private Function InsertRapidPay() As LEAPFunctionResult
        Dim oStopwatch As Stopwatch = Nothing
        Dim oReturn As LEAPFunctionResult = LEAPFunctionResult.Failure

        Try
            oStopwatch = Stopwatch.StartNew

            oReturn = DrawRapidPayImage()
            If oReturn = LEAPFunctionResult.Failure Then Exit Try

            oReturn = LEAPFunctionResult.Success
            m_oWordApplication.ScreenUpdating = True
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        Finally
            If oStopwatch.IsRunning Then oStopwatch.Stop()

            _logger.Debug(String.Format("InsertRapidPayFooter(): {0} ({1})", oReturn, oStopwatch.Elapsed))
        End Try

        Return oReturn
    End Function

    Private Sub ResetFooterView()
        On Error Resume Next
        ' Errors are ignored. With no special pane open, the active pane's view is set to print
        ' layout; otherwise the window's view is set instead.
        If m_oWordApplication.ActiveWindow.View.SplitSpecial = Word.WdSpecialPane.wdPaneNone Then
            m_oWordApplication.ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdPrintView
        Else
            m_oWordApplication.ActiveWindow.View.Type = Word.WdViewType.wdPrintView
        End If
    End Sub

    ''' <summary>
    ''' 28.3464567 is points per centimetre (72 points per inch over 2.54 cm). Example: 2 cm gives
    ''' about 56.69 points, narrowed to Single.
    ''' </summary>
    Private Function ConvertCMtoPoints(ByVal dCM As Double) As Single
        Return dCM * 28.3464567
    End Function
    ''' <summary>
    ''' Gives each region the XML slice for its type: fee summary regions get the Invoice_FeeSummary
    ''' elements, display item regions get the children of Invoice_DisplayItems, and section summary
    ''' regions get the Section_Summary elements. Regions of any other type keep their current data,
    ''' and nothing changes when no data is loaded.
    ''' </summary>
    Private Sub RefreshDataRegionsData()
        Try
            If IsNothing(DataXML) Then Exit Sub

            For Each oRegion As WordBillDataRegion In Me.DataRegions
                Select Case oRegion.Type
                    Case WordbillDataRegionType.FeeSummary
                        oRegion.SectionData = DataXML.Elements("Invoice_FeeSummary")

                    Case WordbillDataRegionType.InvoiceDisplayItems
                        oRegion.SectionData = DataXML.Elements("Invoice_DisplayItems").Elements

                    Case WordbillDataRegionType.SectionSummary
                        oRegion.SectionData = DataXML.Elements("Section_Summary")
                End Select
            Next
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        End Try
    End Sub
End Class
