' Turns record data into Word tables whose cells are content controls bound to a custom XML part,
' and later refreshes the XML those controls read. BuildTable lays out a header row and one bound
' row wrapped in a repeating section, using either sample XML data or a JSON schema.
' UpdateTableFields walks each field node in the same custom part, fetches JSON for its Mapping
' path and converts it to Item elements with ReturnJsonAsXElement. UpdateTableFieldData then
' rewrites RawValue with the unformatted rows and Value with the formatted rows. Both paths must
' agree on proper-cased element names so the bindings resolve.
Imports System.Xml.XPath
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ElriZa.Services.Logging
Imports ElriZa.Content.Interop
Imports ContentControlService = ElriZa.Content.Interop.ContentControlService
Imports Word = Microsoft.Office.Interop.Word

Public Class WordTableFill

    ''' <summary>
    ''' One shared logger for every method here; failures are logged and swallowed rather than
    ''' rethrown.
    ''' </summary>
    Private Shared _logger As ILogger = LoggerFactory.Create("WordTableFill")

#Region "Build Table"

    ''' <summary>
    ''' Picks the layout source: sample XML rows when albeRel has no fieldSchema, otherwise the
    ''' schema's first item properties. Any exception is logged, so callers get no signal that the
    ''' table was not built.
    ''' </summary>
    Public Shared Sub BuildTable(ByVal range As Microsoft.Office.Interop.Word.Range, ByVal xmlData As XElement, oTalveRex As TalveRexument, albeRel As AlbeRel, leapTable As LEAPTable, uniqueId As String)
        ' Build the repeating table the document. Using contentControl name as repeatingSectionContentControl name and it's children name a columns for repeating section 
        Try
            ' xmlData is ignored on the schema branch, so it may be empty there.
            If albeRel.fieldSchema Is Nothing Then
                BuildTableUsingData(range, xmlData, oTalveRex, albeRel, leapTable, uniqueId)
            Else
                BuildTableUsingSchema(range, oTalveRex, albeRel, leapTable, uniqueId)
            End If

        Catch ex As Exception
            _logger.[Error](ex)
        End Try
    End Sub


    Private Shared Sub BuildTableUsingData(ByVal range As Microsoft.Office.Interop.Word.Range, ByVal xmlData As XElement, oTalveRex As TalveRexument, albeRel As AlbeRel, leapTable As LEAPTable, uniqueId As String)
        ' Build the repeating table the document. Using contentControl name as repeatingSectionContentControl name and it's children name a columns for repeating section 
        Try
            Dim range1 As Microsoft.Office.Interop.Word.Range = range
            Dim objContentControls As IContentControlService = New ContentControlService
            ' Nodes() counts every child node, not only elements, so the table can start with more
            ' rows than records; the rows left empty are removed at the end.
            Dim iCBRows As Integer = xmlData.Nodes().Count
            ' Columns come from the first record only; First() throws on a childless xmlData, and
            ' the catch below logs it.
            Dim iCBCols As Integer = xmlData.Elements().First().Elements().Count
            Dim xmlItemList As New List(Of String)
            ' When the target already holds a table or non-blank text without a blank paragraph, a
            ' new paragraph is inserted at the Selection and the table goes there, so it does not
            ' merge into existing content. This uses the Selection, not the passed range.
            If range1.Tables.Count > 0 Or (Not String.IsNullOrWhiteSpace(range1.Text) AndAlso Not range1.Text.Contains(vbCr & vbCr)) Then
                'if table exists add paragraph
                OfficeApplications.Word.Word.WordApplication.Selection.Range.InsertParagraph()
                OfficeApplications.Word.Word.WordApplication.Selection.MoveDown()
                range1 = OfficeApplications.Word.Word.WordApplication.Selection.Range
            End If
            'Insert xml tag
            Dim customPart As Microsoft.Office.Core.CustomXMLPart = WordCustomPart.LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(oTalveRex.WordDocument,
                                                                                              "http://LEAPWordTableFields.com")
            ' Screen updates stay off while rows are built and are restored in the Finally block
            ' even on failure.
            OfficeApplications.Word.Word.WordApplication.ScreenUpdating = False
            Dim oTable As Object = oTalveRex.WordDocument.Tables.Add(range1, iCBRows, iCBCols)
            Dim wTable As Word.Table = CType(oTable, Word.Table)
            With wTable
                For iCount As Integer = 1 To iCBCols
                    ' Row 1 is filled from the first record's children, one column per child
                    ' element, in document order.
                    Dim xmlResponse As IEnumerable(Of XElement) = xmlData.Elements.ElementAtOrDefault(0).Elements
                    .Rows.Item(1).Cells.Item(iCount).Range.Text = xmlResponse.ElementAtOrDefault(iCount - 1).Value
                    Dim xmlItem As String = xmlResponse.ElementAtOrDefault(iCount - 1).Name.LocalName
                    ' For example, root "Matters", record "Matter" and child "Name" give
                    ' "/Matters[1]/Matter[1]/Name[1]", binding the cell to the first record's
                    ' field.
                    Dim xPath As String = String.Format("/{0}[1]/{1}[1]/{2}[1]", xmlData.Name.LocalName.ToString, xmlData.Elements().First.Name.LocalName, xmlItem)
                    Dim childrenTAG = $"RPT {albeRel.jsPath}.{xmlItem}"
                    ' The text control's tag is "RPT " plus jsPath and the child name, which keeps
                    ' it distinct from the repeating-section tag built below.
                    objContentControls.AddContentControlTableFill(oTalveRex.WordDocument, customPart, Word.WdContentControlType.wdContentControlText, uniqueId, albeRel.jsPath, leapTable.id, albeRel.id, .Rows.Item(1).Cells.Item(iCount).Range, xPath, childrenTAG, xmlItem, "", ElriZa.Content.Contracts.Models.MappingType.DIRECT)
                    ' Header captions are proper-cased, so "firstName" becomes "Firstname".
                    xmlItemList.Add(StrConv(xmlResponse.ElementAtOrDefault(iCount - 1).Name.LocalName, VbStrConv.ProperCase))
                Next
                ' Turns on the table borders.
                .Borders.Enable = 1
            End With

            Dim objRow As Word.Row
            With wTable
                ' Rows.Add with row 1 inserts the new row above it, so the headers sit in row 1
                ' and the bound row moves to row 2.
                objRow = .Rows.Add(.Rows.Item(1))
            End With

            ' Cells are 1-based while the list is 0-based, hence count - 1.
            For count = 1 To xmlItemList.Count
                objRow.Cells(count).Range.Text = xmlItemList(count - 1).ToString
            Next

            ' The repeating section binds to the record path without a child step, so Word repeats
            ' row 2 once per record element.
            Dim PTag As String = String.Format("/{0}[1]/{1}[1]", xmlData.Name.LocalName.ToString, xmlData.Elements().First.Name.LocalName)
            Dim repeatingSectionTag = $"RPT {albeRel.jsPath}"
            objContentControls.AddContentControlTableFill(oTalveRex.WordDocument, customPart, Word.WdContentControlType.wdContentControlRepeatingSection, uniqueId, albeRel.jsPath, leapTable.id,
                                                          albeRel.id, wTable.Rows.Item(2).Range, PTag, albeRel.jsPath, "", "", ElriZa.Content.Contracts.Models.MappingType.DIRECT)

            ' Word cell text ends with a carriage return plus Chr(7), so a row whose text is only
            ' those markers is empty. Rows are deleted from the last upward so earlier rows keep
            ' their positions.
            For Each emptyRow As Word.Row In (From rowItem As Word.Row In wTable.Rows
                                              Where Len(Replace(rowItem.Range.Text, vbCr & Chr(7), String.Empty)) = 0).Reverse().ToList()
                emptyRow.Delete()
            Next

        Catch ex As Exception
            _logger.[Error](ex)
        Finally
            OfficeApplications.Word.Word.WordApplication.ScreenUpdating = True
        End Try
    End Sub


    ''' <summary>
    ''' Builds the same two-row layout as the data path, but takes columns from the first schema
    ''' item's properties, so no sample data is needed.
    ''' </summary>
    Private Shared Sub BuildTableUsingSchema(ByVal range As Microsoft.Office.Interop.Word.Range, oTalveRex As TalveRexument, albeRel As AlbeRel, leapTable As LEAPTable, uniqueId As String)
        ' Build the repeating table the document. Using contentControl name as repeatingSectionContentControl name and it's children name a columns for repeating section 
        Try
            Dim range1 As Microsoft.Office.Interop.Word.Range = range
            Dim objContentControls As IContentControlService = New ContentControlService
            Dim iCBRows As Integer = 1
            ' The column count includes hidden properties, while only visible ones get cells.
            ' Visible fields fill the leftmost cells and any extra columns stay blank.
            Dim iCBCols As Integer = albeRel.fieldSchema.Items(0).Properties.Count
            Dim xmlItemList As List(Of String) = New List(Of String)
            If range1.Tables.Count > 0 Or (Not String.IsNullOrWhiteSpace(range1.Text) AndAlso Not range1.Text.Contains(vbCr & vbCr)) Then
                'if table exists add paragraph
                OfficeApplications.Word.Word.WordApplication.Selection.Range.InsertParagraph()
                OfficeApplications.Word.Word.WordApplication.Selection.MoveDown()
                range1 = OfficeApplications.Word.Word.WordApplication.Selection.Range
            End If
            'Insert xml tag
            Dim customPart As Microsoft.Office.Core.CustomXMLPart =
                       WordCustomPart.LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(oTalveRex.WordDocument, "http://LEAPWordTableFields.com")
            OfficeApplications.Word.Word.WordApplication.ScreenUpdating = False
            Dim oTable As Object = oTalveRex.WordDocument.Tables.Add(range1, iCBRows, iCBCols)
            Dim wTable As Word.Table = CType(oTable, Word.Table)
            With wTable
                ' propertyIndex advances only for visible fields, which keeps cells contiguous
                ' when hidden ones are skipped.
                Dim propertyIndex As Integer = 1
                For Each field As KeyValuePair(Of String, Newtonsoft.Json.Schema.JSchema) In albeRel.fieldSchema.Items(0).Properties
                    If field.Value.IsHidden() Then
                        Continue For
                    End If

                    ' The proper-cased key matches the child names ReturnJsonAsXElement later
                    ' writes, so "/Value[1]/Item[1]/Firstname[1]" finds data after an update.
                    Dim fieldName As String = StrConv(field.Key, VbStrConv.ProperCase)
                    Dim fieldType As String = String.Empty
                    If field.Value IsNot Nothing Then
                        If field.Value.Type.HasValue Then
                            ' The schema type name is passed to the control service; fields
                            ' without a declared type pass an empty string.
                            fieldType = field.Value.Type.ToString()
                        End If
                    End If

                    ''Creating globalised ContentControls

                    Dim xPath As String = String.Format("/{0}[1]/{1}[1]/{2}[1]", "Value", "Item", fieldName)

                    objContentControls.AddContentControlTableFill(
                        oTalveRex.WordDocument,
                        customPart,
                        Word.WdContentControlType.wdContentControlText,
                        uniqueId,
                        albeRel.jsPath,
                        leapTable.id,
                        albeRel.id,
                        .Rows.Item(1).Cells.Item(propertyIndex).Range,
                        xPath,
                        $"{albeRel.jsPath}.{field.Key}",
                        fieldName,
                        fieldType,
                        ElriZa.Content.Contracts.Models.MappingType.DIRECT)
                    ' The header caption prefers the schema Description and falls back to a
                    ' readable form of the key.
                    Dim humanReadableName As String = If(field.Value?.Description,
                        Extensions.StringExtensions.ConvertToHumanReadable(field.Key))
                    xmlItemList.Add(humanReadableName)
                    propertyIndex += 1

                Next
                .Borders.Enable = 1
            End With

            Dim objRow As Word.Row
            With wTable
                ' As in the data path, the header row is inserted above row 1, pushing the bound
                ' row to row 2.
                objRow = .Rows.Add(.Rows.Item(1))
                For count = 1 To xmlItemList.Count
                    objRow.Cells(count).Range.Text = xmlItemList(count - 1).ToString()
                Next

                ' The repeating section binds to /Value[1]/Item[1], the formatted rows that
                ' UpdateTableFieldData writes.
                Dim PTag As String = String.Format("/{0}[1]/{1}[1]", "Value", "Item")
                objContentControls.AddContentControlTableFill(
                    oTalveRex.WordDocument,
                    customPart,
                    Word.WdContentControlType.wdContentControlRepeatingSection,
                    uniqueId,
                    albeRel.jsPath,
                    leapTable.id,
                    albeRel.id, .Rows.Item(2).Range, PTag,
                    albeRel.jsPath,
                    "",
                    "",
                    ElriZa.Content.Contracts.Models.MappingType.DIRECT)
            End With

        Catch ex As Exception
            _logger.[Error](ex)
        Finally
            OfficeApplications.Word.Word.WordApplication.ScreenUpdating = True
        End Try
    End Sub

    ''' <summary>
    ''' Gets the range of the current selection if it contains a table.
    ''' </summary>
    ''' <returns>Range of the current selection if it contains a table, otherwise Nothing</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCurrentTableRangeIfFound(ByVal wordDocument As Word.Document) As Object
        ' The range spans exactly the current selection; it is returned only if it overlaps at
        ' least one table, otherwise Nothing.
        Dim rng As Microsoft.Office.Interop.Word.Range = Nothing
        Dim selection = OfficeApplications.Word.Word.WordApplication.Selection
        rng = wordDocument.Range(selection.Start, selection.End)

        selection = Nothing
        If rng.Tables.Count > 0 Then Return rng
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects a JSON array of flat objects; each object becomes an Item element with one
    ''' proper-cased child per property. For example, [{"name":"A","amount":5}] yields
    ''' &lt;Item&gt;&lt;Name&gt;A&lt;/Name&gt;&lt;Amount&gt;5&lt;/Amount&gt;&lt;/Item&gt;.
    ''' </summary>
    Public Shared Function ReturnJsonAsXElement(ByVal jsonString As String) As List(Of XElement)
        Dim xmlElements As New List(Of XElement)
        Try
            Dim xmlHeading As String = "Item"
            Dim xmlItem As XElement
            ' A non-array payload fails the cast, and a property name that is not a valid XML name
            ' throws in the XElement constructor. Either way the catch returns only the items
            ' converted so far.
            Dim jsd As JArray = JsonConvert.DeserializeObject(jsonString)

            For Each jsonRows As JObject In jsd.Children
                Dim itemRoot As New XElement(XName.Get(xmlHeading))
                itemRoot.Add("")
                ' The Item element is copied from itemRoot before children are added.
                xmlItem = New XElement(itemRoot)
                For Each jsonValue As JProperty In jsonRows.Children
                    Dim itemNode As New XElement(StrConv(jsonValue.Name, VbStrConv.ProperCase))
                    ' Values are stored as JSON ToString text, so nested objects or arrays end up
                    ' as JSON text inside the element.
                    itemNode.Add(jsonValue.Value.ToString())
                    xmlItem.Add(itemNode)
                Next
                xmlElements.Add(xmlItem)
            Next
        Catch ex As Exception
            _logger.[Error](ex)
        End Try
        Return xmlElements
    End Function

    ''' <summary>
    ''' Returns Success when the document has no table-fields custom part. It returns Failure at the
    ''' first field whose update fails, leaving later fields untouched.
    ''' </summary>
    Public Shared Function UpdateTableFields(ByVal oTalveRex As TalveRexument) As LEAPFunctionResult
        Dim result As LEAPFunctionResult = LEAPFunctionResult.Success
        Dim customPart As Microsoft.Office.Core.CustomXMLPart = WordCustomPart.LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(oTalveRex.WordDocument, "http://LEAPWordTableFields.com")

        ' Custom part must exists
        If customPart IsNot Nothing Then
            ' Text nodes, such as whitespace between elements, are filtered out, so only field
            ' elements are processed.
            For Each fieldNode As Microsoft.Office.Core.CustomXMLNode In
                customPart.DocumentElement.ChildNodes _
                    .Cast(Of Microsoft.Office.Core.CustomXMLNode) _
                    .Where(Function(fn) fn.NodeType <> Microsoft.Office.Core.MsoCustomXMLNodeType.msoCustomXMLNodeText)

                If AllowUpdate(fieldNode) Then
                    ' Fetching appropriate data to put in table
                    Dim itemElements As List(Of XElement) = Nothing
                    Dim mappingNode As Microsoft.Office.Core.CustomXMLNode = fieldNode.SelectSingleNode("@Mapping")
                    If mappingNode IsNot Nothing Then
                        ' Fields whose mapping IsPathApiTable accepts are skipped as well as those
                        ' AllowUpdate rejects; both checks read the same Mapping attribute.
                        If ElriZa.Content.Utils.XmlUtils.IsPathApiTable(mappingNode.Text) Then
                            GoTo NextHeading
                        End If
                    End If

                    Dim data As Object = FetchJsonDataForMappingPath(fieldNode, oTalveRex)
                    ' No data or an empty JSON array falls back to the field's EmptyValue
                    ' template, so the table keeps one placeholder row.
                    If String.IsNullOrWhiteSpace(data) OrElse data = "[]" Then
                        itemElements = GetEmptyItemList(fieldNode)
                    Else
                        itemElements = ReturnJsonAsXElement(CType(data, String))
                    End If

                    ' Update the table fields
                    If Not UpdateTableFieldData(fieldNode, itemElements) Then
                        result = LEAPFunctionResult.Failure
                        Exit For
                    End If
                End If
NextHeading:
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns a one-item list copied from the node's EmptyValue/Item, or an empty list when there
    ''' is no template. With an empty list UpdateTableFieldData leaves RawValue and Value unchanged.
    ''' </summary>
    Private Shared Function GetEmptyItemList(ByVal fieldNode As Microsoft.Office.Core.CustomXMLNode) As List(Of XElement)
        Dim xmlElements As New List(Of XElement)
        Try
            Dim rawValueNode As XElement = XElement.Parse(fieldNode.XML).XPathSelectElement("EmptyValue/Item")
            If rawValueNode IsNot Nothing Then
                xmlElements.Add(New XElement(rawValueNode))
            End If

        Catch ex As Exception
            _logger.[Error](ex)
            ' The error is shown to the user as well as logged; the caller still gets whatever
            ' list exists.
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex,
                                                   My.AutomationSettings.ApplicationName)
        End Try
        Return xmlElements
    End Function

    ''' <summary>
    ''' Builds a single-row JSON array whose keys are the child names of the first RawValue row,
    ''' each set to a single space. With no RawValue rows the array holds one empty object.
    ''' </summary>
    Private Shared Function GetEmptyJsonArray(ByVal fieldNode As Microsoft.Office.Core.CustomXMLNode) As JArray
        Dim jsonValue As New JObject
        Dim jsonRows As New JArray
        Try
            Dim rawValueFirstRow As XElement = XElement.Parse(fieldNode.XML).XPathSelectElement("RawValue").Elements.FirstOrDefault()
            If rawValueFirstRow IsNot Nothing Then
                For Each childElement As XElement In rawValueFirstRow.Elements()
                    jsonValue.Add(childElement.Name.LocalName, " ")
                Next
            Else
                _logger.Debug("rawValueFirstRow is nothing.")
            End If
            jsonRows.Add(jsonValue)
        Catch ex As Exception
            _logger.[Error](ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex,
                                                   My.AutomationSettings.ApplicationName)
        End Try
        Return jsonRows
    End Function

    ''' <summary>
    ''' Rebuilds the field's RawValue and Value subtrees from itemElements: RawValue keeps the
    ''' values as received, and Value holds the same rows after per-column formatting.
    ''' </summary>
    Private Shared Function UpdateTableFieldData(ByVal leapTableField As Microsoft.Office.Core.CustomXMLNode, ByVal itemElements As List(Of XElement)) As Boolean
        Try
            Dim location As ServerLocation = My.AutomationSettings.LEAPServerLocation
            ' The formatter's culture comes from the configured server location and currency code,
            ' so the formatted output depends on those settings.
            Dim fieldFormatService As New ElriZa.Content.SelriTixter.SelriTixService(location.ToString, My.AutomationSettings.CurrencyCode)
            Dim fieldFormatter As New ElriZa.Content.SelriTixter.SelriTixter(fieldFormatService.GetCultureString())

            Dim rawValueNode As Microsoft.Office.Core.CustomXMLNode = leapTableField.SelectSingleNode("RawValue")
            Dim valueNode As Microsoft.Office.Core.CustomXMLNode = leapTableField.SelectSingleNode("Value")


            ' Empty elements to fill in gathered values per row
            Dim rawValueTable As XElement = New XElement(<RawValue></RawValue>)
            Dim valueTable As XElement = New XElement(<Value></Value>)

            For Each rawValueElement As XElement In itemElements
                ' Each item is copied into RawValue before formatting, because formatting below
                ' edits rawValueElement in place and would otherwise leak into the raw copy.
                rawValueTable.Add(XElement.Parse(rawValueElement.ToString(SaveOptions.DisableFormatting)))
                Dim formatChildren As XElement = XElement.Parse(leapTableField.SelectSingleNode("Formats").XML)
                If formatChildren Is Nothing Then
                    Return False
                End If
                For Each childNodes As XElement In formatChildren.Elements
                    Dim formatFieldName As String = childNodes.Name.LocalName
                    ' A Format of "null", in any case, means the column is left as is. A Formats
                    ' child with no Format attribute makes format Nothing, so ToLower throws and
                    ' the method returns False through the catch.
                    Dim format As String = childNodes.Attribute("Format")
                    If format.ToLower() <> "null" Then
                        For Each formatNode As XElement In rawValueElement.Elements()
                            ' Only the first element with the matching name is formatted for each
                            ' format entry.
                            If formatNode.Name.LocalName = formatFieldName Then
                                formatNode.Value = fieldFormatter.GetFormattedValue(formatNode.Value, format)
                                Exit For
                            End If
                        Next
                    End If
                Next

                ' The now-formatted item is copied into Value; the caller's element objects have
                ' been changed too.
                valueTable.Add(XElement.Parse(rawValueElement.ToString(SaveOptions.DisableFormatting)))
            Next
            ' Replacement happens only when at least one item exists, so an empty list keeps the
            ' previous XML.
            If rawValueTable.HasElements Then
                leapTableField.ReplaceChildSubtree(
                   rawValueTable.ToString(SaveOptions.OmitDuplicateNamespaces), rawValueNode)
                leapTableField.ReplaceChildSubtree(
                   valueTable.ToString(SaveOptions.OmitDuplicateNamespaces), valueNode)
            End If

            Return True
        Catch ex As Exception
            _logger.[Error](ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex,
                                                   My.AutomationSettings.ApplicationName)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the JSON text produced by an AlbeRel carrying the field's Mapping path, or an empty
    ''' string when an exception occurs. That empty string sends the caller to the EmptyValue
    ''' template.
    ''' </summary>
    Private Shared Function FetchJsonDataForMappingPath(ByVal leapTableField As Microsoft.Office.Core.CustomXMLNode, ByVal oTalveRex As TalveRexument) As Object
        Dim data As String = String.Empty
        Try
            Dim tableField As New AlbeRel()
            Dim mappingNode As Microsoft.Office.Core.CustomXMLNode = leapTableField.SelectSingleNode("@Mapping")
            If mappingNode IsNot Nothing Then
                tableField.jsPath = mappingNode.Text
            End If
            ' Calls the AlbeRel's default member with the document info to resolve jsPath into
            ' data.
            data = tableField(oTalveRex.GetTalveRexumentInfo())
        Catch ex As Exception
            _logger.Error(ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
        Return data
    End Function

    ''' <summary>
    ''' Only mappings that start with "apiTables" block updates; a missing Mapping or an exception
    ''' still allows the update.
    ''' </summary>
    Private Shared Function AllowUpdate(ByVal leapTableField As Microsoft.Office.Core.CustomXMLNode) As Boolean
        Try
            Dim mappingNode As Microsoft.Office.Core.CustomXMLNode = leapTableField.SelectSingleNode("@Mapping")
            If mappingNode IsNot Nothing Then
                If mappingNode.Text.StartsWith("apiTables") Then
                    Return False
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
        Return True
    End Function

#End Region

End Class
