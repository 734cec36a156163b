/*
 * Builds Word tables whose data rows repeat for each node of bound custom XML. CreateTableField
 * assembles the table properties, a grid, a header row and an outer repeated-section row bound to
 * the table XPath. Inside that row, CreateRepeatingRow adds one item row whose cells each hold a
 * run content control, created and bound through the injected text field service. CreateFooterRow
 * is separate and builds a totals row, registering an AlbeRel record in the given repository for
 * each column that has a total. ColumnInfo alignment and width drive cell justification and
 * widths, and CreateTagData builds the JSON tag metadata stored on each control.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Office2013.Word;
using DocumentFormat.OpenXml.Wordprocessing;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;



namespace ElriZa.Content
{
    public class TableFieldService : ITableFieldService
    {
        /// <summary>
        /// Creates the run content controls and attaches their XML data bindings, for both data
        /// cells and total cells.
        /// </summary>
        private ITextFieldService _textFieldService;
        public TableFieldService(ITextFieldService textFieldService)
        {
            _textFieldService = textFieldService;
        }
        private TableRow CreateTableHeader(List<ColumnInfo> columns)
        {
            // CantSplit keeps each row from breaking across a page; the repeating row and the
            // footer row set the same property.
            var tableRowProperties = new TableRowProperties(new CantSplit());
            var tableRow = new TableRow(tableRowProperties);
            foreach (var col in columns)
            {
                TableCell tableCell = new TableCell();
                TableCellProperties tableCellProperties = new TableCellProperties(CreateTableWidthFromColInfo(col));
                Paragraph paragraph = new Paragraph();
                // With Unknown alignment no paragraph properties are added, so the header
                // paragraph carries no justification of its own.
                if (col.Alignment != ColumnAlignment.Unknown)
                {                   
                    Justification justification = new Justification() { Val = ToJustificationValues(col.Alignment) };
                    ParagraphProperties paragraphProperties = new ParagraphProperties(justification);
                    paragraph.Append(paragraphProperties);
                }
                paragraph.Append(new Run(new Text(col.HeaderText)));
                tableCell.Append(tableCellProperties);
                tableCell.Append(paragraph);
                tableRow.Append(tableCell);
            }
            return tableRow;
        }

        /// <summary>
        /// The tag JObject is shared and changed in place: for each column, xPath, jsPath and
        /// fieldName are overwritten and then serialized. Each cell's tag therefore holds that
        /// column's values, and the object is left holding the last column's values.
        /// </summary>
        private SdtRow CreateRepeatingRow(List<ColumnInfo> columns, JObject tag)
        {
            var sdtRow = new SdtRow();

            //Row Properties
            SdtPlaceholder sdtPlaceholder = new SdtPlaceholder();
            sdtPlaceholder.DocPartReference = new DocPartReference();
            sdtPlaceholder.DocPartReference.Val = "";
            // Marks this row as one item of the repeated section declared on the enclosing SdtRow
            // in CreateTableField.
            SdtRepeatedSectionItem sdtRepeatedSectionItem = new SdtRepeatedSectionItem();
            SdtProperties sdtProperties = new SdtProperties(sdtPlaceholder, sdtRepeatedSectionItem);

            //Row Content
            SdtContentRow sdtContentRow = new SdtContentRow();
            var tableRowProperties = new TableRowProperties(new CantSplit());
            TableRow tableRow = new TableRow(tableRowProperties);
            foreach (var col in columns)
            {
                tag["xPath"] = col.Xpath;
                tag["jsPath"] = col.JsPath;
                tag["fieldName"] = col.ColumnName;
                var tagJson = JsonConvert.SerializeObject(tag, formatting: Formatting.None);
                var contentControlRun = _textFieldService.CreateRunContentControl(col.JsPath, tagJson);
                // Binds the cell's control to the column XPath in the LEAP table fields namespace,
                // so its value comes from the matching custom XML node.
                _textFieldService.AddBinding(contentControlRun, XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace, col.Xpath);

                TableCell tableCell = CreateAlignedTableCell(col.Alignment, contentControlRun);
                // CreateAlignedTableCell creates empty cell properties, so the width has to be
                // appended afterwards.
                tableCell.TableCellProperties.Append(CreateTableWidthFromColInfo(col));
                tableRow.Append(tableCell);
            }
            sdtContentRow.Append(tableRow);
            SdtEndCharProperties sdtEndCharProperties = new SdtEndCharProperties();


            sdtRow.Append(sdtProperties);
            sdtRow.Append(sdtContentRow);
            sdtRow.Append(sdtEndCharProperties);
            return sdtRow;
        }
        /// <summary>
        /// A positive width is in dxa (twentieths of a point), so 1440 gives a fixed cell one inch
        /// wide. A width of zero or less gives an auto width with the value "0".
        /// </summary>
        private TableCellWidth CreateTableWidthFromColInfo(ColumnInfo col)
        {
            TableCellWidth tableCellWidth;
            if(col.Width_Dxa > 0)
            {
                tableCellWidth = new TableCellWidth()
                {
                    Type = TableWidthUnitValues.Dxa,
                    Width = col.Width_Dxa.ToString()
                };
            }
            else
            {
                tableCellWidth = new TableCellWidth()
                {
                    Type = TableWidthUnitValues.Auto,
                    Width = "0"
                };
            }
            return tableCellWidth;
        }
        /// <summary>
        /// The field is optional; with null the cell holds only the paragraph, which is what footer
        /// columns without totals get.
        /// </summary>
        private TableCell CreateAlignedTableCell(ColumnAlignment alignment, SdtElement field = null)
        {
            //Row content
            Paragraph paragraph = new Paragraph();
            if (alignment != ColumnAlignment.Unknown)
            {
                Justification justification = new Justification() { Val = ToJustificationValues(alignment) };
                ParagraphProperties paragraphProperties = new ParagraphProperties(justification);
                paragraph.Append(paragraphProperties);
            }
            if(field != null)paragraph.Append(field);
            TableCellProperties tableCellProperties = new TableCellProperties();
            TableCell tableCell = new TableCell(tableCellProperties, paragraph);

            return tableCell;

        }
        /// <summary>
        /// Only Right and Center map to themselves; every other value, Left included, maps to Left.
        /// Both callers filter out Unknown before calling this.
        /// </summary>
        private JustificationValues ToJustificationValues(ColumnAlignment alignment)
        {
            if (alignment == ColumnAlignment.Right)
                return JustificationValues.Right;
            if (alignment == ColumnAlignment.Center)
                return JustificationValues.Center;
            else
                return JustificationValues.Left;
        }
        /// <summary>
        /// Columns with HasTotal get a bound content control and an AlbeRel entry keyed by the
        /// column Id in the repository; other columns get an empty aligned cell. No cell widths are
        /// set in this row.
        /// </summary>
        public TableRow CreateFooterRow(List<ColumnInfo> columns, EntityRepository<AlbeRel, WordProcessingDocumentDataStore> albeRelsCustomXml)
        {
            var tableRowProperties = new TableRowProperties(new CantSplit());
            var tableRow = new TableRow(tableRowProperties);
            foreach (var col in columns)
            {
                SdtRun sdtRun = null;
                if (col.HasTotal)
                {
                    var xPath = col.TotalXPath;
                    var jsPath = col.TotalJsPath;
                    AlbeRel albeRel = new AlbeRel()
                    {
                        Id = col.Id,
                        MappingType = MappingType.AreaTable,
                        IsInConditionalField = false,
                        Mapping = jsPath,
                        Format = col.Format,
                        Type = col.DataType
                    };
                    albeRelsCustomXml.AddOrUpdate(albeRel, albeRel.Id);

                    var tag = CreateTagData("", "", "",
                        col.Id,
                        xPath,
                        "AlbeRel",
                        col.ColumnName,
                        col.DataType,
                        jsPath,
                        MappingType.AreaTable);

                    // The tag is the CreateTagData object serialized without indentation. The
                    // field is marked "AlbeRel" with AreaTable mapping.
                    sdtRun = _textFieldService.CreateRunContentControl(jsPath, tag.ToString(Formatting.None));
                    // Binds to the total XPath in the AlbeRel namespace, not the table fields
                    // namespace used by data cells.
                    _textFieldService.AddBinding(sdtRun, XmlConverterFactory.AlbeRelsConfig.XmlNameSpace, xPath);
                }

                TableCell tableCell = CreateAlignedTableCell(col.Alignment, sdtRun);


                tableRow.AppendChild(tableCell);
            }
            return tableRow;
        }
        public Table CreateTableField(string leapTableFieldId, List<ColumnInfo> columns, string tableJsPath, string tableXpath, string styleId, int tableWidth)
        {
            var table = new Table();
            var tableProperties = new TableProperties();
            var tableStyle = new TableStyle() { Val = styleId };
            // Pct widths are in fiftieths of a percent, so 5000 makes the table span 100% of the
            // available width.
            var tableWidthProp = new TableWidth() { Width = "5000", Type = TableWidthUnitValues.Pct };
            var tableLayout = new TableLayout() { Type = TableLayoutValues.Autofit };
            var tableLook = new TableLook() { Val = "04A0", FirstRow = true, LastRow = false, FirstColumn = true, LastColumn = false, NoHorizontalBand = false, NoVerticalBand = true };
            var tableGrid = new TableGrid();
            foreach (var col in columns)
            {
                // Grid column widths copy Width_Dxa as is, without the auto fallback used for cell
                // widths.
                var gridColumn = new GridColumn() { Width = col.Width_Dxa.ToString() };
                tableGrid.Append(gridColumn);
            }
            tableProperties.Append(tableStyle);
            tableProperties.Append(tableWidthProp);
            tableProperties.Append(tableLook);
            tableProperties.Append(tableLayout);
            TableRow tableHeaderRow = CreateTableHeader(columns);

            var tableRow = new SdtRow();
            var tableRowProperties = new SdtProperties();
            // With the default AreaTable mapping type, this tag gets jsPath "AreaTable" and
            // mapping set to tableJsPath. No fieldName or fieldType key is added because those
            // arguments are empty.
            var tag = CreateTagData("", "", "", leapTableFieldId, tableXpath, "LEAPTableField", "", "", tableJsPath);
            var sdtAlias = new SdtAlias() { Val = tableJsPath };
            // The tag is serialized before CreateRepeatingRow changes the same object, so the
            // table-level tag keeps only the table values.
            var sdtTag = new Tag() { Val = JsonConvert.SerializeObject(tag, formatting: Formatting.None) };
            var dataBinding = new DocumentFormat.OpenXml.Office2013.Word.DataBinding()
            {
                PrefixMappings = "xmlns:ns0='" + XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace + "' ",
                XPath = tableXpath
            };
            // Declares the repeated section; the single item row from CreateRepeatingRow is its
            // content.
            var repeatingSection = new SdtRepeatedSection();
            tableRowProperties.Append(sdtAlias);
            tableRowProperties.Append(sdtTag);
            tableRowProperties.Append(dataBinding);
            tableRowProperties.Append(repeatingSection);
            var tableContent = new SdtContentRow();
            var rowContent = CreateRepeatingRow(columns, tag);
            tableContent.Append(rowContent);
            tableRow.Append(tableRowProperties);
            tableRow.Append(tableContent);

            // Children are appended in schema order: tblPr, then tblGrid, then the rows, with the
            // header row first.
            table.Append(tableProperties);
            table.Append(tableGrid);
            table.Append(tableHeaderRow);
            table.Append(tableRow);
            return table;
        }
        /// <summary>
        /// Seven keys are always present, and fieldName, fieldType and mapping are added only when
        /// they are not empty. The jsPath key holds the mappingType name, not the mapping argument.
        /// </summary>
        private JObject CreateTagData(string tableId, string fieldId, string fileOrder, string id, string xPath, string type, string fieldName = "", string fieldType = "", string mapping = "", MappingType mappingType =MappingType.AreaTable)
        {
            
            JObject jObject = new JObject()
            {                
                { "tableId", tableId },
                { "fieldId", fieldId},
                { "fileOrder", fileOrder},
                { "Id", id },
                { "xPath", xPath },
                { "type", type },
                { "jsPath", mappingType.ToString() }                
            };
            if (fieldName != string.Empty) jObject.Add("fieldName", fieldName);
            if (fieldType != string.Empty) jObject.Add("fieldType", fieldType);
            if (mapping != string.Empty) jObject.Add("mapping", mapping);
            return jObject;
        }
    }
}
