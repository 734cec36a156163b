Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports System.Diagnostics
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml.Linq

Partial Friend Class WordBillTable
  Implements IDisposable

  Private m_sTableId As String

  Public Property ShowHeading As Boolean = True

  Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of WordBillTable).AddApplicationName(ApplicationName.LWB)

  Public Sub New(oParentRegion As WordBillDataRegion, oDataXML As XElement)
    Dim sGUID As String = oDataXML.@GUID
    Dim sSpringColumnName As String = "Description"
    ParentRegion = oParentRegion

    'Locate all columns associated with the data element
    'Columns can be at at multiple levels underneath the data node for itemisation reasons
    HeaderItems = oDataXML.Elements.Where(Function(oRecord) oRecord.Name <> XName.Get("Print_Columns") And oRecord.Name <> XName.Get("Item"))
    ' AllColumns includes hidden columns, so the spring column is found even when it is not
    ' displayed; FormatSpringColumn then skips it.
    AllColumns = oDataXML.Elements(XName.Get("Print_Columns")).Elements

    'We need to know what columns we are displaying and their position in the results
    DisplayColumns = From oColumn In oDataXML.Elements(XName.Get("Print_Columns")).Elements
                     Where mCommon.ToBoolean(oColumn.@Display) Order By CInt(oColumn.@ColOrder) Ascending

    'We need to see if the report wants us to itemise the results or not
    If Not String.IsNullOrEmpty(sGUID) Then
      SectionId = New Guid(sGUID)
    End If

    ' An empty or missing GUID aborts construction here. A malformed non-empty one has already
    ' thrown in the Guid constructor above.
    If String.IsNullOrEmpty(sGUID) Then
      Throw New DalteBexbillException("We appear to have a DATA error. Each section much has it's own GUID")
    End If

    ' This is also the Word bookmark name, and bookmark names allow only letters, digits and
    ' underscores. A 36-character GUID loses its hyphens, giving 6 + 32 = 38 characters, under
    ' Word's 40-character limit.
    m_sTableId = $"LOWBT_{sGUID.Replace("-", "")}"

    Select Case ParentRegion.Type
      Case WordbillDataRegionType.FeeSummary
        Heading = "Fee Summary"

        'We need to locate a Work Done By element so as to glean the data to display within the table
        'We include the WDB header so that we can get the logo name and therefore display the correct logo
        Items = oDataXML.Elements(XName.Get("WorkDoneBy")).Elements

        'For fee summaries the staff name is the spring column
        sSpringColumnName = "Staff_Name"

      Case WordbillDataRegionType.InvoiceDisplayItems
        ' Heading keys both the document variables and the saved formatting part, so two sections
        ' with the same Description share them.
        Heading = oDataXML.Elements(XName.Get("Description", "")).Value

        'For INVOICE DISPLAY ITEMS section, the outter most items we want
        Items = oDataXML.Elements.Where(Function(oRecord) oRecord.Name = XName.Get("Item") Or oRecord.Name = XName.Get("Group"))

      Case WordbillDataRegionType.SectionSummary
        Heading = "Section Summary"

        'For section summary, the outter most items we want
        Items = oDataXML.Elements.Where(Function(oRecord) oRecord.Name = XName.Get("Item"))

      ' Items stays Nothing here, so no table is built for this section.
      Case Else
        Heading = "Unknown"

    End Select

    'Locate a spring column
    SpringColumnXML =
      (From oColumn In AllColumns
       Where (oColumn.Name = sSpringColumnName)).FirstOrDefault

    ' Setting Itemised writes a document variable keyed by Heading, so this must come after the
    ' Select Case that sets Heading. It must also come before ReturnGroupedItems, which reads the
    ' variable back.
    Itemised = mCommon.ToBoolean(oDataXML.Elements(XName.Get("Wordbill_Itemised")).Value)

    'This allows us to calculate the WIP Value
    Items = ReturnGroupedItems(Items)

    ' GetFormattingXML matches saved parts on Heading, so formatting can only be loaded once
    ' Heading is known.
    FormattingLoad()

  End Sub

  Friend Property ParentRegion As WordBillDataRegion

  Private ReadOnly Property WordDocument As Microsoft.Office.Interop.Word.Document
    Get
      Return ParentRegion.ParentWordbill.WordDocument
    End Get
  End Property

  Private Property HeaderItems As IEnumerable(Of XElement)

  Private Property Items As IEnumerable(Of XElement)

  Friend Property AllColumns As IEnumerable(Of XElement)

  Friend Property DisplayColumns As IEnumerable(Of XElement)

  Private Property SpringColumnXML As XElement

  Public Property ApplyStyleColumnBands As Boolean

  Public Property ApplyStyleFirstColumn As Boolean

  Public Property ApplyStyleHeadingRows As Boolean

  Public Property ApplyStyleLastColumn As Boolean

  Public Property ApplyStyleLastRow As Boolean

  Public Property ApplyStyleRowBands As Boolean

  Public Property Heading As String

  Public Property HeadingFormat As Boolean

  Friend Property SectionId As Guid

  Friend Property TableRange As Microsoft.Office.Interop.Word.Range

  Public Property WordTableObject As Microsoft.Office.Interop.Word.Table

  Public ReadOnly Property Id As String
    Get
      Return m_sTableId
    End Get
  End Property

  Friend ReadOnly Property [Type] As WordbillDataRegionType
    Get
      Return ParentRegion.Type
    End Get
  End Property

  ''' <summary>
  ''' Stored as a document variable per Heading rather than in a field; it reads as False when the
  ''' variable is absent.
  ''' </summary>
  Public Property Itemised As Boolean
    Get
      Return mCommon.ToBoolean(DocumentVariableGet(WordDocument, ConstructItemisedDocVariableName(Heading), False.ToString))
    End Get
    Set(value As Boolean)
      DocumentVariableSet(WordDocument, ConstructItemisedDocVariableName(Heading), value.ToString)
    End Set
  End Property

  ''' <summary>
  ''' The row list holds Items.Count + 2 rows: index 0 takes the column titles and the last takes
  ''' the average/total cells. Each column writes one cell per item starting at its own
  ''' RecordCounter, so every column must start from the same value for a row's cells to line up. An
  ''' index past the list throws and is rethrown wrapped.
  ''' </summary>
  Private Sub ProcessColumnItems(ByRef oColumn As WordBillPrintColumn, oItems As IEnumerable(Of XElement), ByRef oRows As List(Of TableRow))
    Try
      If IsNothing(oItems) Then Return
      For Each oItem In oItems
        oRows(oColumn.RecordCounter).Append(oColumn.ReturnItemValue(oItem))

        'we need to keep just the header record count in step with the underlying item records
        'So this counter is referencing the item record number
        oColumn.RecordCounter += 1

      Next
    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

  End Sub

  ''' <summary>
  ''' Removes the first custom XML part whose Section matches this section's formatting; the next
  ''' FormattingSave writes a fresh one. Errors are logged and shown, not rethrown.
  ''' </summary>
  Friend Sub ResetTableFormatting()
    Try

      'This will delete all the XML Stream in the word document and then enable us to start again
      'We will construct the necessary fresh Stream when we INSERT IN the Data
      Dim oXML As XElement = GetFormattingXML()

      If IsNothing(oXML) Then
        Exit Sub

      End If

      Dim iPartCount = WordDocument.CustomXMLParts.Count

      ' At most one part is deleted and the loop exits at once. Continuing after Delete would
      ' shift the 1-based indexes and run past the reduced count.
      For i = 1 To iPartCount
        Dim oPart As Microsoft.Office.Core.CustomXMLPart = WordDocument.CustomXMLParts(i)

        If XElement.Parse(oPart.XML).Elements(XName.Get("Section")).Value = oXML.Elements(XName.Get("Section")).Value Then
          oPart.Delete()
          Exit For

        End If

      Next

    Catch ex As Exception
      _logger.Error(ex)
      ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName.LEAP)

    End Try

  End Sub


#Region "Construct Data"
  Private Function ConstructData() As Table
    Dim oWordTable As Table = Nothing
    Dim oRows As New List(Of TableRow)
    Dim bFirstPass As Boolean = True

    Try
      'Iterate through each column and iterate though each DeliveryItem and populate the rows      
      'We need to be careful here, we have a row per record and the column header and footer ROWS

      If Not IsNothing(Items) AndAlso Items.Count > 0 Then
        'If there are no print columns to display, then return nothing
        If DisplayColumns.Count = 0 Then
          _logger.Debug("There are not print columns to display")

          ' Leaving oWordTable as Nothing tells InsertTableIntoDocument there is nothing to
          ' insert.
          Exit Try

        End If

        oWordTable = New Table

        'We add a row for each record
        For i = 0 To Items.Count - 1
          oRows.Add(New TableRow())

        Next

        'Add the rows for column title
        oRows.Add(New TableRow())

        'Add the rows for the (average) grouped items
        oRows.Add(New TableRow)

        ' This row gets one cell per column in the same loop that writes the titles, so its cells
        ' stay aligned with the column order.
        Dim oAvgTableRow As TableRow = oRows.Last

        For Each oColumn In DisplayColumns
          'Create a column record
          Dim oNewColumn As New WordBillPrintColumn(oColumn)
          'Write the column header
          oRows(0).Append(mOpenXMLTable.ReturnNewCell(oNewColumn.ColumnTitle))
          'Itirate through the items, writing the result to the relevant rows
          ProcessColumnItems(oNewColumn, Items, oRows)

          'Deal with total/grouped totals
          '========================================================
          Select Case True
            ' Select Case True takes the first matching case, so a column flagged both Average and
            ' Total shows only the average.
            Case oNewColumn.Average
              'This is the last row in the table
              oAvgTableRow.Append(mOpenXMLTable.ReturnNewCell(oNewColumn.AverageAmount))
            Case oNewColumn.Total
              'This is the last row in the table
              oAvgTableRow.Append(mOpenXMLTable.ReturnNewCell(oNewColumn.TotalAmount))
            Case bFirstPass And ParentRegion.ParentWordbill.FormatTotalRow
              'Indicate that each insert column is the result of a group
              oAvgTableRow.Append(mOpenXMLTable.ReturnNewCell("Total"))
            Case Else
              oAvgTableRow.Append(mOpenXMLTable.ReturnNewCell(""))

          End Select
          ' This is cleared after the first column whatever that column held. The "Total" label
          ' can therefore appear only in the first display column, and only when that column has
          ' neither an average nor a total.
          bFirstPass = False

        Next

        oWordTable.Append(oRows.ToArray())

      End If


    Catch ex As Exception
      _logger.Error(ex)
      ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName.LEAP)

    End Try


    Return oWordTable

  End Function

  ''' <summary>
  ''' Returns the default formatting resource unless a custom XML part has a Section equal to
  ''' Heading; the first such part wins. Every part is parsed, so one that fails to parse throws,
  ''' and the error is rethrown wrapped.
  ''' </summary>
  Private Function GetFormattingXML() As XElement
    Dim oFormattingXML As XElement = Nothing

    Try
      'We always want a default construct
      oFormattingXML = XElement.Parse(My.Resources.DefaultTableFormatting)

      If String.IsNullOrEmpty(Heading) Then
        Exit Try

      End If

      For i = 1 To WordDocument.CustomXMLParts.Count
        Dim oXML As XElement = XElement.Parse(WordDocument.CustomXMLParts(i).XML)

        If oXML.Elements(XName.Get("Section")).Value = Heading Then
          'Overwrite the default
          oFormattingXML = oXML
          Exit For

        End If

      Next

    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

    Return oFormattingXML

  End Function

  ''' <summary>
  ''' Keeps at most one part per Section value by deleting the first match before adding. oXML must
  ''' already carry its Section element.
  ''' </summary>
  Private Sub SetFormattingXML(oXML As XElement)
    Try
      'Get Rid of any existing XML
      Dim iPartCount As Integer = WordDocument.CustomXMLParts.Count

      ' As in ResetTableFormatting, exiting right after Delete keeps the fixed count and indexes
      ' valid.
      For i As Integer = 1 To iPartCount
        Dim oPart As Microsoft.Office.Core.CustomXMLPart = WordDocument.CustomXMLParts(i)
        If XElement.Parse(oPart.XML).Elements(XName.Get("Section")).Value = oXML.Elements(XName.Get("Section")).Value Then
          oPart.Delete()
          Exit For

        End If

      Next

      WordDocument.CustomXMLParts.Add(oXML.ToString)
      _logger.Debug("SetFormattingXML")
      _logger.Debug(oXML.ToString)

    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

  End Sub

  Public Sub InsertSampleTable(ByRef oRange As Microsoft.Office.Interop.Word.Range)
    Try
      ' Three rows: titles, one sample row and a formula row. Cells are addressed by ColumnOrder,
      ' which must fall within 1 to DisplayColumns.Count.
      WordTableObject = oRange.Tables.Add(oRange, 3, DisplayColumns.Count)

      ' Insert headings for each of the columns
      For Each oColumn In DisplayColumns
        Dim sAvgTotalFormula = String.Empty
        Dim oNewColumn As New WordBillPrintColumn(oColumn)
        Dim sSampleData As String = "Sample Data"

        'Add Column values
        Select Case oNewColumn.DataType.ToString
          Case "Date"
            sSampleData = Now.ToShortDateString

          Case "Numeric"
            ' Formatting zero lets the sample show the column's number format.
            sSampleData = 0.ToString(oNewColumn.Format)

        End Select

        WordTableObject.Cell(1, oNewColumn.ColumnOrder).Range.Text = oNewColumn.ColumnTitle
        WordTableObject.Cell(2, oNewColumn.ColumnOrder).Range.Text = sSampleData

        Select Case True
          Case oNewColumn.Average
            sAvgTotalFormula = "=AVERAGE(Above)"

          Case oNewColumn.Total
            sAvgTotalFormula = "=SUM(Above)"

        End Select

        If Not String.IsNullOrEmpty(sAvgTotalFormula) Then
          ' Adds a Word formula field that averages or sums the numeric cells above, using the
          ' column's number format.
          WordTableObject.Cell(3, oNewColumn.ColumnOrder).Formula(sAvgTotalFormula, oNewColumn.Format)

        End If

      Next

    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

    'Add bookmark and insert the XML at the relevant point
    Try
      'Once populate the table realign the range and set the bookmark
      oRange.Bookmarks.Add(m_sTableId, oRange)

      ' Format runs before FormattingSave so the saved part records the formatting just applied.
      Format()

      FormattingSave()

    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

  End Sub

  Public Sub InsertIntoDocument(oRange As Microsoft.Office.Interop.Word.Range)
    SetHeaderVariableValues()

    If ShowHeading Then
      oRange.Text = Heading
      ApplySectionHeadingStyle(oRange)

      'Move down one line/paragraph
      oRange.InsertParagraphAfter()

    End If

    ' Document.Range.End lies past the final paragraph mark, where nothing can be inserted, so at
    ' the document end the point moves back one. For example, a document end of 120 with
    ' oRange.End 120 gives 119.
    Dim iParagraphFix As Integer = IIf(WordDocument.Range.End <= oRange.End, WordDocument.Range.End - 1, oRange.End)
    TableRange = WordDocument.Range(iParagraphFix, iParagraphFix)

    InsertTableIntoDocument(TableRange)

    ' When no table was inserted, the heading written above is cleared so it is not left on its
    ' own.
    If TableRange.Tables.Count <> 0 Then
      oRange.End = TableRange.End

    ElseIf TableRange.Tables.Count = 0 Then
      oRange.Text = ""

    End If

  End Sub

  Private Sub InsertTableIntoDocument(ByRef oRange As Microsoft.Office.Interop.Word.Range)
    Dim oFinalBody As DocumentFormat.OpenXml.Wordprocessing.Body = Nothing
    Dim oDebugger As Stopwatch = Stopwatch.StartNew
    Dim oBookmark As BookmarkFix = Nothing
    Dim oTable As Table = Nothing
    Dim bRemoveParagraph As Boolean = False

    Try
      oTable = ConstructData()

      If IsNothing(oTable) Then
        Exit Try

      End If

      'Delete any tables, usually sample table
      For tableCounterDelete = oRange.Tables.Count To 1 Step -1
        ' Counting down keeps the remaining indexes valid as each deletion renumbers the
        ' collection.
        oRange.Tables(tableCounterDelete).Delete()

      Next

      oBookmark = New BookmarkFix(oRange)

      Dim iCellCount As Integer = oTable.Descendants(Of TableCell).Count
      If iCellCount = 0 Then
        _logger.Debug("The table does not contain any cells")
        Exit Try

      End If

      FixRangeIfTables(oRange, bRemoveParagraph)

      Dim oPackageStream = mOpenXMLHelper.GetPackageStreamFromRange(oRange)


      Dim sDoc As WordprocessingDocument = WordprocessingDocument.Open(oPackageStream, True)

      oFinalBody = sDoc.MainDocumentPart.Document.Body

      oFinalBody.InsertBefore(oTable, oFinalBody.FirstChild)

      ' Saving and flushing before ConvertPackageToXML makes the serialized package include the
      ' inserted table.
      sDoc.MainDocumentPart.Document.Save()
      sDoc.Save()

      'Replace the contents of the insertion point with the stream and then add the bookmark to point to it
      'We need to reference the absolute start and insertion range between document updates
      oRange.InsertXML(ConvertPackageToXML(sDoc).ToString)

      If My.Debug.Debug.ShowScreenUpdating Then ParentRegion.ParentWordbill.WordApplication.ScreenRefresh()

      ' InsertXML replaces the range content, so the bookmark is added again over the new content.
      oRange.Bookmarks.Add(m_sTableId, oRange)

      If My.Debug.Debug.ShowScreenUpdating Then ParentRegion.ParentWordbill.WordApplication.ScreenRefresh()

      WordTableObject = oRange.Tables(1)
      'We can have multiple tables. Say if we we are itemised
      oRange.End = WordTableObject.Range.End

      WordTableObject.Range.Fields.Update()

      Format()

      oBookmark.PerformFix()

      If bRemoveParagraph Then
        'This happens around the XML insert and move it back by one and then delete the Paragraph previously created
        oRange.Parent.Range(oRange.End, oRange.End + 1).Delete()

      End If

      'Change the format of the last row of each table
      'Grouped (totals) row should be bold and with a single total border
      If ParentRegion.ParentWordbill.FormatTotalRow Then
        ' The last row is the average/total row built in ConstructData.
        Dim oTableRow As Microsoft.Office.Interop.Word.Row = WordTableObject.Rows(WordTableObject.Rows.Count)

        oTableRow.Range.Font.Bold = True

        With oTableRow.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderTop)
          .LineStyle = Microsoft.Office.Interop.Word.WdLineStyle.wdLineStyleSingle
          .LineWidth = Microsoft.Office.Interop.Word.WdLineWidth.wdLineWidth150pt

        End With

      End If

    Catch ex As Exception
      _logger.Error(ex)
      ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName.LEAP)

    End Try

    oDebugger.Stop()
    _logger.Debug($"InsertTableInfoDocument: {oDebugger.Elapsed}")
    oDebugger = Nothing

  End Sub

  ''' <summary>
  ''' Looks for a table within the range or up to two characters past its end, clamped to the
  ''' document end. For example, a range 100–100 in a document ending at 101 checks 100–100;
  ''' otherwise it checks 100–102. Errors are logged and shown, not rethrown, so insertion continues
  ''' with the range unchanged.
  ''' </summary>
  Private Sub FixRangeIfTables(ByRef insertionRange As Microsoft.Office.Interop.Word.Range, ByRef bRemoveParagraph As Boolean)
    Dim iStartRange As Int64 = insertionRange.Start
    Dim iEndRange As Int64 = insertionRange.End

    'In testing we find that if we insert a table at the end of the document we have problems with the range
    'in the following update
    'Thus, we need to add a paragraph after the range
    'In this situation we will need to delete this added paragraph post processing
    Try
      Dim iEndPosition As Int64

      If (iEndRange + 2) > insertionRange.Parent.Range.End Then
        iEndPosition = iEndRange

      Else
        iEndPosition = iEndRange + 2

      End If

      If insertionRange.Parent.Range(insertionRange.Start, iEndPosition).Tables.Count <> 0 Then
        insertionRange.InsertParagraphAfter()

        'Now fix our range here
        insertionRange = insertionRange.Parent.Range(iStartRange, iEndRange)

        bRemoveParagraph = True

      End If

    Catch ex As Exception
      _logger.Error(ex)
      ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName.LEAP)

    End Try

  End Sub
#End Region

#Region "Table Formatting"
  ''' <summary>
  ''' Gives the Word table the Wordbill table style, the style options and heading row held in the
  ''' properties, then the column formatting.
  ''' </summary>
  Private Sub Format()
    If IsNothing(WordTableObject) Then Exit Sub

    With WordTableObject
      .Style = LEAP_TABLE_STYLE
      .ApplyStyleColumnBands = ApplyStyleColumnBands
      .ApplyStyleFirstColumn = ApplyStyleFirstColumn
      .ApplyStyleHeadingRows = ApplyStyleHeadingRows
      .ApplyStyleLastColumn = ApplyStyleLastColumn
      .ApplyStyleLastRow = ApplyStyleLastRow
      .ApplyStyleRowBands = ApplyStyleRowBands
      .Rows(1).HeadingFormat = HeadingFormat

    End With

    FormatColumns()

  End Sub

  Private Sub FormattingLoad()
    'Apply Table Formatting
    'We could have had the following attributes stuffed into ONE attribute but this allows us to have more control of ANY updates
    'and therefore BACKWARD compatibility
    Dim oXML As XElement = Nothing

    Try
      oXML = GetFormattingXML()

      If IsNothing(oXML) Then
        Exit Try

      End If

      ' Each ApplyStyle element must hold a value CBool accepts, such as True or False. An empty
      ' or missing one throws; the error is logged and shown, and the remaining properties keep
      ' their previous values.
      ApplyStyleColumnBands = CBool(oXML.Elements(XName.Get("ApplyStyleColumnBands")).Value)
      ApplyStyleFirstColumn = CBool(oXML.Elements(XName.Get("ApplyStyleFirstColumn")).Value)
      ApplyStyleHeadingRows = CBool(oXML.Elements(XName.Get("ApplyStyleHeadingRows")).Value)
      ApplyStyleLastColumn = CBool(oXML.Elements(XName.Get("ApplyStyleLastColumn")).Value)
      ApplyStyleLastRow = CBool(oXML.Elements(XName.Get("ApplyStyleLastRow")).Value)
      ApplyStyleRowBands = CBool(oXML.Elements(XName.Get("ApplyStyleRowBands")).Value)

      If Not String.IsNullOrEmpty(oXML.Elements(XName.Get("Itemised")).Value) Then
        HeadingFormat = CBool(oXML.Elements(XName.Get("Itemised")).Value)

      End If

      ' A non-empty HeadingFormat element takes precedence over the value read just above.
      If Not String.IsNullOrEmpty(oXML.Elements(XName.Get("HeadingFormat")).Value) Then
        HeadingFormat = CBool(oXML.Elements(XName.Get("HeadingFormat")).Value)

      End If

      _logger.Debug("FormattingLoad")
      _logger.Debug(oXML.ToString)

    Catch ex As Exception
      _logger.Error(ex)
      ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName.LEAP)

    End Try

    oXML = Nothing

  End Sub

  Private Sub FormatColumns()
    Dim oFormatting As XElement = Nothing

    Try
      'Now we need to recreate any column formatting
      If IsNothing(WordTableObject) Then
        Exit Try

      End If

      ' Saved formatting is applied by position, so it is skipped when the counts differ, for
      ' example after a column was added or deleted in Word.
      If WordTableObject.Columns.Count <> DisplayColumns.Count Then
        _logger.Debug("We are not going to load the column formatting as the number of columns in the XML is different to the number of columns in table")
        Exit Try

      End If

      oFormatting = GetFormattingXML()

      'Finally, format each column
      For Each oColumn In DisplayColumns.OrderBy(Function(oRecord) CInt(oRecord.@ColOrder))
        ' DisplayColumns is already ordered by ColOrder, so this index is the column's 1-based
        ' position. IndexOf finds the element because the deferred query yields the same XElement
        ' instances on each pass.
        FormatColumn(oColumn, DisplayColumns.ToList.IndexOf(oColumn) + 1, oFormatting)

      Next

      ' The spring column is handled last, so its width setting follows the per-column widths.
      FormatSpringColumn(DisplayColumns)

    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

  End Sub

  ''' <summary>
  ''' A ColumnFormatting entry whose Name matches the column element's name replaces the alignment
  ''' and width taken from the data XML. A missing or "0" width turns word wrap on. Alignment is
  ''' applied per cell as a WdParagraphAlignment value, and the width is set in points only when it
  ''' is non-negative.
  ''' </summary>
  Private Sub FormatColumn(oColumnXML As XElement, iColumnIndex As Integer, oFormattingXML As XElement)
    Dim sAlignment = oColumnXML.@Alignment
    Dim bWordWrap As Boolean = False
    Dim sWidth = oColumnXML.@Width
    Dim oColumn As Microsoft.Office.Interop.Word.Column = WordTableObject.Columns(iColumnIndex)

    If String.IsNullOrEmpty(sWidth) Then sWidth = 0

    If Not IsNothing(oFormattingXML) Then
      Dim oXMLColumn = (From oRecord In oFormattingXML.Elements(XName.Get("ColumnFormatting")).Elements
                        Where CType(oRecord.@Name, XName) = oColumnXML.Name).FirstOrDefault

      If Not IsNothing(oXMLColumn) Then
        sAlignment = oXMLColumn.@Alignment
        sWidth = oXMLColumn.@Width

      End If

    End If

    'Fix WordWrap for Narrative columns (we don't have any other MULTI-LINE columns at sTheMoment)
    If sWidth = "0" Then bWordWrap = True

    'Apply and alignment and wordwrap
    If Not String.IsNullOrEmpty(sAlignment) Then
      If IsNumeric(CInt(sAlignment)) Then
        Try
          For Each oCell As Microsoft.Office.Interop.Word.Cell In oColumn.Cells
            oCell.Range.ParagraphFormat.Alignment = CInt(sAlignment)
            oCell.WordWrap = bWordWrap

          Next

        Catch ex As Exception
          _logger.Error(ex)
          ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName.LEAP)

        End Try

      End If

    End If

    If Not String.IsNullOrEmpty(sWidth) Then
      'Deal with column width 
      If IsNumeric(sWidth) Then
        Dim sngWidth As Single = CSng(sWidth)

        Try
          If sngWidth >= 0 Then
            oColumn.SetWidth(sngWidth, Microsoft.Office.Interop.Word.WdRulerStyle.wdAdjustSameWidth)

          End If

        Catch ex As Exception
          _logger.Error(ex)
          ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName.LEAP)

        End Try

        bWordWrap = True

      End If

    End If

  End Sub

  Private Sub FormatSpringColumn(oDisplayColumns As IEnumerable(Of XElement))
    Dim iSpringColumnIndex = 0

    Try
      If IsNothing(SpringColumnXML) Then
        Exit Sub

      End If

      If Not mCommon.ToBoolean(SpringColumnXML.@Display) Then
        Exit Sub

      End If

      ' IndexOf relies on SpringColumnXML being the same element instance the DisplayColumns query
      ' yields; both come from the section's Print_Columns.
      iSpringColumnIndex = oDisplayColumns.ToList.IndexOf(SpringColumnXML) + 1

      'Ensure this column is NOT wide assigned a width
      WordTableObject.Columns(iSpringColumnIndex).Width = 0

    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

  End Sub

  ''' <summary>
  ''' Reads the table's current style flags back into the properties. It then writes them, with the
  ''' column formatting, under a Section element equal to Heading, the key GetFormattingXML matches
  ''' on. Errors are logged and shown, not rethrown.
  ''' </summary>
  Public Sub FormattingSave()
    Dim oXMLExisting As XElement = Nothing

    'This creates emptyy XML with the XML DECLARATION
    'This is to ensure the category is always the FIRST element
    Dim oEmptyXML As XElement = New XElement(XName.Get("TableFormatting"))
    oEmptyXML.Add(String.Empty)

    Dim oXML As New XElement(oEmptyXML)

    Try
      oXMLExisting = GetFormattingXML()

      If Not IsNothing(oXMLExisting) Then
        oXML = oXMLExisting

      End If

      'Apply Table Formatting
      'We could have had the following attributes stuffed into ONE attribute but this allows us to have more control of ANY updates
      'and therefore BACKWARD compatibility
      If Not IsNothing(WordTableObject) Then
        With WordTableObject
          ApplyStyleColumnBands = .ApplyStyleColumnBands
          ApplyStyleFirstColumn = .ApplyStyleFirstColumn
          ApplyStyleHeadingRows = .ApplyStyleHeadingRows
          ApplyStyleLastColumn = .ApplyStyleLastColumn
          ApplyStyleLastRow = .ApplyStyleLastRow
          ApplyStyleRowBands = .ApplyStyleRowBands

          ' Rows.HeadingFormat returns -1 for true, 0 for false and wdUndefined when the rows
          ' differ, so any non-zero value is saved as True.
          HeadingFormat = (.Rows.HeadingFormat <> 0)

        End With

      End If

      AddOrChangeElement(oXML, "Section", Heading)

      AddOrChangeElement(oXML, "ApplyStyleColumnBands", ApplyStyleColumnBands.ToString)
      AddOrChangeElement(oXML, "ApplyStyleFirstColumn", ApplyStyleFirstColumn.ToString)
      AddOrChangeElement(oXML, "ApplyStyleHeadingRows", ApplyStyleHeadingRows.ToString)
      AddOrChangeElement(oXML, "ApplyStyleLastColumn", ApplyStyleLastColumn.ToString)
      AddOrChangeElement(oXML, "ApplyStyleLastRow", ApplyStyleLastRow.ToString)
      AddOrChangeElement(oXML, "ApplyStyleRowBands", ApplyStyleRowBands.ToString)
      AddOrChangeElement(oXML, "HeadingFormat", HeadingFormat.ToString)

      'Deal with column heights, widths and Alignment
      If WordTableObject IsNot Nothing Then
        FormattingSaveColumns(oXML)

      End If

      SetFormattingXML(oXML)

    Catch ex As Exception
      _logger.Error(ex)
      ErrorHandlerUtils.ShowUnexpectedError(ex, ApplicationName.LEAP)

    End Try

    oXML = Nothing

  End Sub

  ''' <summary>
  ''' Columns are walked in ColOrder against Word columns 1, 2, 3 and so on. The count check is what
  ''' keeps each XML column paired with its Word column.
  ''' </summary>
  Private Sub FormattingSaveColumns(ByRef oFormattingXML As XElement)
    Dim iColumnCounter As Integer = 1
    Dim oFormattingsXML As XElement = Nothing

    Try
      If WordTableObject.Columns.Count <> DisplayColumns.Count Then
        _logger.Debug("We are not going to save the column formatting as the number of columns in the XML is different to the number of columns in table")
        Exit Try

      End If

      oFormattingsXML = (From oRecord In oFormattingXML.Elements()
                         Where oRecord.Name = XName.Get("ColumnFormatting")).FirstOrDefault


      If IsNothing(oFormattingsXML) Then
        oFormattingsXML = New XElement(New XElement(XName.Get("ColumnFormatting")))
        oFormattingXML.Add(oFormattingsXML)

      End If

      For Each oColumnFormat In DisplayColumns.OrderBy(Function(oRecord) CInt(oRecord.@ColOrder))
        'We need to identify what we want to save first though!!
        'We wants to mimic the structure of the original (DATA) XML when saving column format
        'Data for context + Column Format within Data
        'And we want to include ALL columns in the XML

        Dim sColumnFormatName = oColumnFormat.Name.ToString
        Dim oXMLColumnFormat = (From oRecord In oFormattingsXML.Elements
                                Where oRecord.@Name = sColumnFormatName).FirstOrDefault

        Dim bAddNewColumn As Boolean = False

        If IsNothing(oXMLColumnFormat) Then
          oXMLColumnFormat = New XElement(New XElement(XName.Get("Column")))
          bAddNewColumn = True

        End If

        'Now we merely have to attach the specific Column XML format properly

        ' ...... here we either ADD the NEW attribute its new value overwrites the existing
        'This will either ADD the element/attribute or behave as an update
        Dim oColumn As Microsoft.Office.Interop.Word.Column = WordTableObject.Columns(iColumnCounter)

        ' Alignment is taken from the first cell of the column only.
        oXMLColumnFormat.@Alignment = CStr(oColumn.Cells.Item(1).Range.ParagraphFormat.Alignment)
        oXMLColumnFormat.@Name = oColumnFormat.Name.ToString
        oXMLColumnFormat.@Width = CStr(oColumn.Width)

        'Update this column's actual formatting
        oColumnFormat.@Alignment = CStr(oColumn.Cells.Item(1).Range.ParagraphFormat.Alignment)
        oColumnFormat.@Width = CStr(oColumn.Width)

        If bAddNewColumn Then
          oFormattingsXML.Add(oXMLColumnFormat)

        End If

        iColumnCounter += 1

      Next

    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

  End Sub

#End Region

  ''' <summary>
  ''' Item and Staff elements pass through unchanged. Any other element is replaced by its child
  ''' Items when itemised. Otherwise its Amount_IncTax, Amount_ExTax and Amount_Tax are set to the
  ''' sum of its child Items, rounded to 2 places; for example 10.005 and 20.004 give 30.01. A
  ''' parent with no child Items gets 0. An empty or non-numeric child amount makes CDbl throw, and
  ''' the error is rethrown wrapped. Returns Nothing when oItems is Nothing.
  ''' </summary>
  Private Function ReturnGroupedItems(oItems As IEnumerable(Of XElement)) As IEnumerable(Of XElement)
    'This takes the items passed in and turns them into groups of items by amalgamating their values BY ITEM
    Dim oXMLResultsBilling As XElement = New XElement(XName.Get("Result"))
    oXMLResultsBilling.Add(String.Empty)
    Dim oXMLResults As XElement = New XElement(oXMLResultsBilling)

    Dim oResults As IEnumerable(Of XElement) = Nothing

    Try
      'In the GetDeliveryItemColumnValue IS where we do this currently

      'Depending on how many items we interate around this is expesive
      If IsNothing(oItems) Then Exit Try

      For Each oItem In oItems
        Dim oChildItems = oItem.Elements(XName.Get("Item"))

        If oItem.Name = XName.Get("Item") Or oItem.Name = XName.Get("Staff") Then
          ' XContainer.Add clones an element that already has a parent, so the returned items are
          ' copies held under the Result element, not the nodes inside the section's data XML.
          oXMLResults.Add(oItem)

        Else

          'Grab the last row
          If Itemised Then
            'Do NOT group the data ???
            'This needs to be THE LOWEST LEVEL (child deepest level) to determine this behaviour
            oXMLResults.Add(oChildItems)

          Else
            'Added a new record to the data set
            'This clones the existing XML DATA for the Amount fields
            'Column data is the underlying XML DATA at a PARTICULAR LEVEL
            AddOrChangeElement(oItem, "Amount_IncTax", CStr(System.Math.Round(oChildItems.Sum(Function(oRecord) CDbl(oRecord.Elements(XName.Get("Amount_IncTax")).Value)), 2)))
            AddOrChangeElement(oItem, "Amount_ExTax", CStr(System.Math.Round(oChildItems.Sum(Function(oRecord) CDbl(oRecord.Elements(XName.Get("Amount_ExTax")).Value)), 2)))
            AddOrChangeElement(oItem, "Amount_Tax", CStr(System.Math.Round(oChildItems.Sum(Function(oRecord) CDbl(oRecord.Elements(XName.Get("Amount_Tax")).Value)), 2)))

            oXMLResults.Add(oItem)

          End If

        End If

      Next

      'Finally, add our group row
      oResults = oXMLResults.Elements

    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

    Return oResults

  End Function

#Region "Load - Save Document Variables"
  ''' <summary>
  ''' Every child of the section other than Print_Columns and Item, including Group elements,
  ''' becomes a document variable named LOWBF_, Heading and the element name. Nothing is written when
  ''' Heading is empty.
  ''' </summary>
  Private Sub SetHeaderVariableValues()
    Try
      If String.IsNullOrEmpty(Heading) Then
        Exit Sub

      End If

      'Step 1
      'Get the header elements which show LOGO and COMPANY NAME
      For Each oHeaderItem In HeaderItems
        DocumentVariableSet(WordDocument, FIELD_PREFIX & ReturnSectionFieldName(Heading, oHeaderItem.Name.ToString), oHeaderItem.Value)

      Next

    Catch ex As Exception
      Throw New DalteBexbillException(ex.Message, ex)

    End Try

  End Sub

#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If Not IsNothing(WordTableObject) Then
        ' FinalReleaseComObject drops every reference held through this runtime wrapper, so any
        ' other holder of the same table object is left with an unusable reference.
        If Marshal.IsComObject(WordTableObject) Then Marshal.FinalReleaseComObject(WordTableObject)
        WordTableObject = Nothing

      End If
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
