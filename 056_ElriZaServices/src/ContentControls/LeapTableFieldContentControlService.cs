/*
 * Inserts and builds Word content controls for repeating table fields, each bound through an XML
 * mapping to a custom XML part that stores a LeapTableField record. InsertTableField adds one
 * field control at the cursor and either reuses the enclosing repeating section or wraps a new one
 * around it. The Build methods lay out a new table, an inline paragraph or a footnote-style pair
 * of controls, then wrap the result in a repeating section. Every control is created at the
 * current selection by AddContentControlTableField, so each step first selects its target range;
 * SetTableFieldContentControlProperties then binds the control under the field's element and
 * writes a JSON tag. The field record is saved to the document's data store before controls are
 * mapped, and saved again when the section sits inside a conditional field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.SelriTixter;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services.ContentControls
{
    public class LeapTableFieldContentControlService : ILeapTableFieldContentControlService
    {
        /// <summary>
        /// Text given to every control through SetPlaceholderText at the end of
        /// SetTableFieldContentControlProperties.
        /// </summary>
        private const string PLACEHOLDERTEXT = "\u200b";
        private readonly ILogger _logger;
        private readonly IFieldHighlightService _fieldHighlightService;
        /// <summary>
        /// Property names of the two columns that BuildFootnoteTableField creates: the superscript
        /// index and the note text.
        /// </summary>
        private const string ENOTE_PROPERTYNAME_INDEX = "index";
        private const string ENOTE_PROPERTYNAME_NOTE = "note";

        public LeapTableFieldContentControlService(IFieldHighlightService fieldHighlightService)
        {
            // The logger is created here rather than injected; the highlight service comes from
            // the caller.
            _logger = LoggerFactory.Create<LeapTableFieldContentControlService>();
            _fieldHighlightService = fieldHighlightService;
        }

        public ContentControl InsertTableField(
            IWordDocumentProvider documentProvider,
            TableFieldInfo tableFieldInfo)
        {
            var wordDocument = documentProvider.WordDocument;

            // A duplicate collapsed to its start lets the checks below inspect the insertion point
            // without changing the user's selection.
            Range range = wordDocument.Application.Selection.Range.Duplicate;
            range.End = range.Start;

            FieldInsertionRangeValidator.ValidateTableFieldInsertionRange(range);

            // Whole-row repetition needs a table cell, because the repeating section later wraps
            // the entire row that holds the new control.
            if (tableFieldInfo.RepeatTableRow)
            {
                if (range.Tables.Count == 0 || !range[WdInformation.wdWithInTable])
                {
                    throw new System.ApplicationException("This field can only be added within a table cell");
                }

                try
                {
                    // Reading row 1 of the table works as a probe: if Word cannot address the
                    // table's rows, the catch below turns that message into a clearer error, and
                    // any other failure is rethrown unchanged.
                    var table = range.Tables[1];
                    var row = table.Rows[1];

                    var useIncludeHeaderRow = row.Range;
                }
                catch (Exception ex)
                {
                    if (ex.Message.Contains("table has vertically merged cells"))
                    {
                        throw new ApplicationException("Cannot insert table field here because the table has vertically merged cells.", ex);
                    }
                    else
                    {
                        throw;
                    }
                }
            }

            // Looks for an existing repeating section around the insertion point; its Id decides
            // below whether a stored field is reused or a new one is created.
            var findResult = new RepeatingSectionFinder().Find(range);
            this.ValidateRepeatingSection(findResult, tableFieldInfo, range);

            var xmlConverter = XmlConverterFactory.GetXmlConverter<LeapTableField>();
            var wordDocumentDataStore = new WordDocumentDataStore(documentProvider.WordDocument);
            var leapTableFieldRepo = new EntityRepository<LeapTableField, IDataStore>(xmlConverter, wordDocumentDataStore);
            LeapTableField tableField;

            // No Id means no existing section, so a new field is built from the info. Otherwise
            // the stored field must exist, or insertion stops before anything is written to the
            // document.
            if (string.IsNullOrEmpty(findResult.Id))
            {
                tableField = AlbeRelsFactory.CreateLeapTableField(tableFieldInfo);
            }
            else
            {
                tableField = leapTableFieldRepo.Get(findResult.Id);
                if (tableField == null)
                {
                    throw new System.ApplicationException("Cannot find LeapTableField " + findResult.Id);
                }
            }

            // Adds the property as an empty entry in the first empty-value row, so the new column
            // has a slot there; a property that is already present is left as it is.
            if (!tableField.EmptyValue.FirstOrDefault().FieldList.ContainsKey(tableFieldInfo.PropertyName))
            {
                tableField.EmptyValue.FirstOrDefault().FieldList.Add(tableFieldInfo.PropertyName, String.Empty);
            }

            if (!tableField.FieldFormatList.ContainsKey(tableFieldInfo.PropertyName))
            {
                // New properties get the string "null" as their format entry; existing entries are
                // kept.
                tableField.FieldFormatList.Add(tableFieldInfo.PropertyName, "null");
            }

            // The formatter is built from the culture string and currency symbol that
            // SelriTixService gives for the region and currency code, and SetValue applies them to
            // the incoming value.
            var leapFormatService = new SelriTixService(tableFieldInfo.Region, tableFieldInfo.CurrencyCode);
            var leapFormatter = new SelriTixter(leapFormatService.GetCultureString());
            tableField.SetValue(leapFormatter, tableFieldInfo.Value, leapFormatService.GetCurrencySymbol());

            // The record is stored before any control is mapped, so the custom XML part fetched
            // next already holds this field's element for the mappings to point at.
            leapTableFieldRepo.AddOrUpdate(tableField, tableField.Id);

            // Check-box fields get a check-box control; every other field gets rich text.
            var controlType = tableFieldInfo.IsCheckbox ? WdContentControlType.wdContentControlCheckBox : WdContentControlType.wdContentControlRichText;
            CustomXMLPart customPart = (CustomXMLPart)wordDocumentDataStore.GetCustomXmlPart(XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace);
            // The cell maps to the first Item and its repeating section maps to all Item nodes, so
            // the section repeats once for each data row. The property name is escaped because square brackets
            // would otherwise be read as an XPath predicate.
            string rowMapping = $"/Value[1]/Item[1]/{this.EscapeBracketsInPropertyName(tableFieldInfo.PropertyName)}[1]";
            // Created at the current selection, which is still the user's cursor at this point.
            ContentControl contentControl = AddContentControlTableField(documentProvider.WordDocument, customPart, controlType, tableField.Id, rowMapping, tableFieldInfo);

            // add repeating section block if not presetn
            var sectionMapping = "/Value[1]/Item";
            // For an existing section this is the control that was found. If creating a new
            // section below fails with an error other than "Command failed", it keeps this value.
            ContentControl topLevelControl = findResult.RepeatingSection;
            if (findResult.IsFound)
            {
                // A section found without its properties set is bound and tagged now; one whose
                // properties are already set is left untouched.
                if (findResult.NeedToSetProperties)
                {
                    SetTableFieldContentControlProperties(topLevelControl, customPart, tableField.Id, sectionMapping, tableFieldInfo);
                }
            }
            else
            {
                Range cbRange;

                if (tableFieldInfo.RepeatTableRow)
                {
                    var rowRange = contentControl.Range;
                    // Row number at the end of the control's range, e.g. a control in row 3 gives
                    // 3, so the whole of row 3 is selected and becomes the repeating section.
                    var lastRowNumber = rowRange[WdInformation.wdEndOfRangeRowNumber];
                    cbRange = rowRange.Tables[1].Rows[lastRowNumber].Range;
                }
                else
                {
                    // Widens the range by one character on each side so the new section encloses
                    // the field control, not just its contents.
                    cbRange = contentControl.Range.Duplicate;
                    cbRange.Start = contentControl.Range.Start - 1;
                    cbRange.End = contentControl.Range.End + 1;
                }

                // Selecting matters because AddContentControlTableField always creates the control
                // at the selection.
                cbRange.Select();
                try
                {
                    topLevelControl = AddContentControlTableField(
                        documentProvider.WordDocument,
                        customPart,
                        WdContentControlType.wdContentControlRepeatingSection,
                        tableField.Id,
                        sectionMapping,
                        tableFieldInfo);

                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                    // On "Command failed" the field control and its contents are deleted and the
                    // stored record removed, so neither is left behind, and the caller gets null.
                    // Any other error is logged and insertion continues.
                    if (ex.Message == "Command failed")
                    {
                        contentControl.Delete(true);
                        leapTableFieldRepo.Remove(tableField.Id);
                        return null;
                    }
                }
            }

            // Skipped when no section exists, for example when creating a new section failed with
            // an error other than "Command failed".
            if (topLevelControl != null)
            {
                this.SetIsInConditionalFieldFlag(wordDocumentDataStore, topLevelControl, tableField);
            }

            // move cursor to end of new content control so another one can be added
            MoveToRangeAfterContentControl(contentControl.Range);
            this.HighlightField(documentProvider, contentControl, tableField);

            return contentControl;
        }

        private void HighlightField(IWordDocumentProvider documentProvider, ContentControl cc, LeapTableField tableField)
        {
            // Shading is applied only when the Word settings, resolved at call time, ask for
            // shaded content-control fields.
            if (ServiceLocator.Resolve<IAutomationSettingsService>().GetWordSettings().ShadeContentControlFields)
            {
                _fieldHighlightService.HighlightField(documentProvider, cc, tableField);
            }
        }

        private void SetIsInConditionalFieldFlag(IDataStore dataStore, ContentControl cc, LeapTableField tableField)
        {
            // Only a direct parent whose tag begins with the conditional-field element name
            // counts; the record is then marked and saved again so the stored flag matches the
            // document.
            if ((cc.ParentContentControl != null) &&
                (cc.ParentContentControl.Tag != null) &&
                (cc.ParentContentControl.Tag.StartsWith(XmlConverterFactory.LeapConditionalFieldsConfig.ElementName)))
            {
                tableField.IsInConditionalField = true;
                var leapTableFieldRepo = new EntityRepository<LeapTableField, IDataStore>(XmlConverterFactory.GetXmlConverter<LeapTableField>(), dataStore);
                leapTableFieldRepo.AddOrUpdate(tableField, tableField.Id);
            }
        }

        /// <summary>
        /// Builds a complete repeating field with one control per property name: a one-row table
        /// plus a header row when RepeatTableRow is set, otherwise controls placed side by side in
        /// one paragraph.
        /// </summary>
        public ContentControl BuildTableField(
           IWordDocumentProvider documentProvider,
           TableFieldInfo tableFieldInfo,
           params string[] propertyNames)
        {
            var document = documentProvider.WordDocument;
            // Moves the cursor clear of existing tables and text before anything is built.
            var startRange = this.PrepareTableRange(document);
            var wordDocumentDataStore = new WordDocumentDataStore(documentProvider.WordDocument);
            // One record is created for all property names, so every column maps under the same
            // field Id.
            var leapTableField = this.CreateLeapTableField(wordDocumentDataStore, tableFieldInfo, propertyNames);
            var tableFieldCustomXmlPart = (CustomXMLPart)wordDocumentDataStore.GetCustomXmlPart(XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace);

            Range lastRange;
            if (tableFieldInfo.RepeatTableRow)
            {
                lastRange = this.BuildTableColumns(document, tableFieldCustomXmlPart, startRange, leapTableField.Id, tableFieldInfo, propertyNames);
            }
            else
            {
                lastRange = this.BuildRepeatingColumns(document, tableFieldCustomXmlPart, startRange, leapTableField.Id, tableFieldInfo, propertyNames);
            }

            // The data row or paragraph returned by the builder is selected so that the repeating
            // section below wraps exactly that range.
            lastRange.Select();

            var mapping = "/Value[1]/Item";
            ContentControl contentControl = AddContentControlTableField(
                document,
                tableFieldCustomXmlPart,
                WdContentControlType.wdContentControlRepeatingSection,
                leapTableField.Id,
                mapping,
                tableFieldInfo);

            this.SetIsInConditionalFieldFlag(wordDocumentDataStore, contentControl, leapTableField);
            return contentControl;
        }

        /// <summary>
        /// Same flow as BuildTableField, but with a fixed index/note pair of inline controls
        /// instead of caller-given property names.
        /// </summary>
        public ContentControl BuildFootnoteTableField(
            IWordDocumentProvider documentProvider,
            TableFieldInfo tableFieldInfo)
        {
            var document = documentProvider.WordDocument;
            var startRange = this.PrepareTableRange(document);
            var wordDocumentDataStore = new WordDocumentDataStore(documentProvider.WordDocument);
            var leapTableField = this.CreateLeapTableField(wordDocumentDataStore, tableFieldInfo, ENOTE_PROPERTYNAME_INDEX, ENOTE_PROPERTYNAME_NOTE);
            var tableFieldCustomXmlPart = (CustomXMLPart)wordDocumentDataStore.GetCustomXmlPart(XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace);
            var lastRange = this.BuildFootnoteColumns(document, tableFieldCustomXmlPart, startRange, leapTableField.Id, tableFieldInfo);

            lastRange.Select();

            var mapping = "/Value[1]/Item";
            ContentControl contentControl = AddContentControlTableField(
                document,
                tableFieldCustomXmlPart,
                WdContentControlType.wdContentControlRepeatingSection,
                leapTableField.Id,
                mapping,
                tableFieldInfo);

            this.SetIsInConditionalFieldFlag(wordDocumentDataStore, contentControl, leapTableField);

            return contentControl;
        }

        /// <summary>
        /// Returns a collapsed range at the cursor, moved onto a new paragraph when needed. The
        /// range is re-selected because later steps insert at the selection.
        /// </summary>
        private Range PrepareTableRange(Document wordDocument)
        {
            Range range = wordDocument.Application.Selection.Range.Duplicate;
            range.End = range.Start;

            _logger.Debug(string.Format("PrepareTableRange Start range 1 {0} to {1}", range.Start, range.End));

            // ensure selection is outside of any existing tables
            if (range.Tables.Count > 0 ||
                (!string.IsNullOrWhiteSpace(range.Text) && !range.Text.Contains("\r\r")))
            {
                wordDocument.Application.Selection.Range.InsertParagraph();
                wordDocument.Application.Selection.MoveDown();
                range = wordDocument.Application.Selection.Range.Duplicate;
            }

            // ensure any change is reflected back to the document
            range.Select();

            _logger.Debug(string.Format("PrepareTableRange Start range 2 {0} to {1}", range.Start, range.End));

            return range;
        }

        /// <summary>
        /// Creates, formats and stores a fresh record covering all the given property names, and
        /// returns it so its Id can be used in the mappings.
        /// </summary>
        private LeapTableField CreateLeapTableField(
            IDataStore dataStore,
            TableFieldInfo tableFieldInfo,
            params string[] propertyNames)
        {
            LeapTableField table = AlbeRelsFactory.CreateLeapTableField(tableFieldInfo, propertyNames);

            var leapFormatService = new SelriTixService(tableFieldInfo.Region, tableFieldInfo.CurrencyCode);
            var leapFormatter = new SelriTixter(leapFormatService.GetCultureString());
            table.SetValue(leapFormatter, tableFieldInfo.Value, leapFormatService.GetCurrencySymbol());

            var xmlConverter = XmlConverterFactory.GetXmlConverter<LeapTableField>();
            var leapTableFieldRepo = new EntityRepository<LeapTableField, IDataStore>(xmlConverter, dataStore);
            leapTableFieldRepo.AddOrUpdate(table, table.Id);

            return table;
        }

        /// <summary>
        /// Builds a table of one row and one column per property; e.g. "Name" and "Amount" give two
        /// cells holding text controls mapped to Item[1]/Name[1] and Item[1]/Amount[1].
        /// </summary>
        private Range BuildTableColumns(
            Document wordDocument,
            CustomXMLPart tableFieldCustomXmlPart,
            Range startRange,
            string tableId,
            TableFieldInfo tableFieldInfo,
            params string[] propertyNames)
        {
            var rows = 1;
            var numProperties = propertyNames.Length;
            var addedPropertyNames = new List<string>();
            var table = wordDocument.Tables.Add(startRange, rows, numProperties);

            var ctr = 1;
            foreach (var propertyName in propertyNames)
            {
                // PropertyName on the shared info is overwritten on each pass because the control
                // title and tag read it; after the loop it holds the last name.
                tableFieldInfo.PropertyName = propertyName;
                var xmlMapping = $"/Value[1]/Item[1]/{this.EscapeBracketsInPropertyName(tableFieldInfo.PropertyName)}[1]";
                // Each cell is selected first because the control is created at the selection.
                table.Rows[1].Cells[ctr].Range.Select();
                AddContentControlTableField(wordDocument, tableFieldCustomXmlPart, WdContentControlType.wdContentControlText, tableId, xmlMapping, tableFieldInfo);
                addedPropertyNames.Add(propertyName);
                ctr++;
            }

            table.Borders.Enable = 1;
            // Rows.Add with row 1 as the argument inserts the new row above it, so the new row
            // becomes a header showing the property names and the control row moves to row 2.
            var newRow = table.Rows.Add(table.Rows[1]);
            for (int i = 1; i <= addedPropertyNames.Count; i++)
            {
                newRow.Cells[i].Range.Text = addedPropertyNames[i - 1].ToString();
            }

            // Row 2 is the data row, and the caller wraps it in the repeating section.
            var lastRange = table.Rows[2].Range;
            return lastRange;
        }

        /// <summary>
        /// Places one text control per property one after another in the starting paragraph, then
        /// returns that whole paragraph for the repeating section to wrap.
        /// </summary>
        private Range BuildRepeatingColumns(
            Document wordDocument,
            CustomXMLPart tableFieldCustomXmlPart,
            Range startRange,
            string tableId,
            TableFieldInfo tableFieldInfo,
            params string[] propertyNames)
        {
            var rangeWithin = startRange.Duplicate;
            rangeWithin.Select();

            for (int ii = 0; ii < propertyNames.Length; ii++)
            {
                tableFieldInfo.PropertyName = propertyNames[ii];
                var xmlMapping = $"/Value[1]/Item[1]/{this.EscapeBracketsInPropertyName(tableFieldInfo.PropertyName)}[1]";
                var contentControl = AddContentControlTableField(wordDocument, tableFieldCustomXmlPart, WdContentControlType.wdContentControlText, tableId, xmlMapping, tableFieldInfo);

                // The cursor is moved past every control except the last, so each new control
                // follows the previous one instead of nesting inside it.
                if (ii < propertyNames.Length - 1)
                {
                    MoveToRangeAfterContentControl(contentControl.Range);
                }
            }

            // Expanding to the paragraph covers every control added after the start, even though
            // the start range was collapsed.
            rangeWithin.Expand(WdUnits.wdParagraph);
            return rangeWithin.Duplicate;
        }

        /// <summary>
        /// Collapsing to the end still leaves the range inside the control, so moving one character
        /// steps over its closing boundary. The range is collapsed again and selected so the next
        /// insertion happens after the control.
        /// </summary>
        private void MoveToRangeAfterContentControl(Range previousContentControlRange)
        {
            Range range = previousContentControlRange.Duplicate;

            object collapseEnd = WdCollapseDirection.wdCollapseEnd;
            range.Collapse(ref collapseEnd);
            object unitCharacter = WdUnits.wdCharacter;
            object move = 1;
            range.Move(ref unitCharacter, ref move);
            collapseEnd = WdCollapseDirection.wdCollapseEnd;
            range.Collapse(ref collapseEnd);
            range.Select();
        }

        /// <summary>
        /// Builds the footnote layout: a superscript index control followed by a normal-size note
        /// control in the same paragraph, both mapped under the first Item.
        /// </summary>
        private Range BuildFootnoteColumns(
            Document wordDocument,
            CustomXMLPart tableFieldCustomXmlPart,
            Range startRange,
            string tableId,
            TableFieldInfo tableFieldInfo)
        {
            var rangeWithin = startRange.Duplicate;
            rangeWithin.Select();

            _logger.Debug(string.Format("Start range {0} to {1}", startRange.Start, startRange.End));

            tableFieldInfo.PropertyName = ENOTE_PROPERTYNAME_INDEX;
            var xmlMapping = $"/Value[1]/Item[1]/{ENOTE_PROPERTYNAME_INDEX}[1]";
            var indexCC = AddContentControlTableField(wordDocument, tableFieldCustomXmlPart, WdContentControlType.wdContentControlText, tableId, xmlMapping, tableFieldInfo);
            // When the new control's text reads a single space, "1" is written so the index is
            // visible; the note below is filled with "Sample Note" in the same way.
            if (indexCC.Range.Text == " ")
            {
                indexCC.Range.Text = "1";
            }

            indexCC.Range.Font.Superscript = 1;

            MoveToRangeAfterContentControl(indexCC.Range);

            tableFieldInfo.PropertyName = ENOTE_PROPERTYNAME_NOTE;
            xmlMapping = $"/Value[1]/Item[1]/{ENOTE_PROPERTYNAME_NOTE}[1]";
            var noteCC = AddContentControlTableField(wordDocument, tableFieldCustomXmlPart, WdContentControlType.wdContentControlText, tableId, xmlMapping, tableFieldInfo);

            if (noteCC.Range.Text == " ")
            {
                noteCC.Range.Text = "Sample Note";
            }

            // Superscript is turned off explicitly so the note does not take on the index's
            // formatting.
            noteCC.Range.Font.Superscript = 0;

            rangeWithin.Expand(WdUnits.wdParagraph);
            return rangeWithin.Duplicate;
        }

        private ContentControl AddContentControlTableField(
            Document wordDocument,
            CustomXMLPart customPart,
            WdContentControlType controlType,
            string id,
            string xmlMapping,
            TableFieldInfo tableFieldInfo)
        {
            // No range is passed to Add, so Word places the control at the current selection;
            // every caller selects its target range first.
            ContentControl contentControl =
                wordDocument
                    .ContentControls
                    .Add(controlType);

            this.SetTableFieldContentControlProperties(contentControl, customPart, id, xmlMapping, tableFieldInfo);
            return contentControl;
        }

        private void SetTableFieldContentControlProperties(
            ContentControl contentControl,
            CustomXMLPart customPart,
            string id,
            string xmlMapping,
            TableFieldInfo tableFieldInfo)
        {
            var xmlConfig = XmlConverterFactory.LeapTableFieldsConfig;
            // Full path into the custom part, e.g. id "7" and mapping "/Value[1]/Item" give
            // "/ns0:LEAPWordTableFields[1]/" + ElementName + "-7/Value[1]/Item".
            string xmlMapPath = $"/ns0:LEAPWordTableFields[1]/{xmlConfig.ElementName}-{id}{xmlMapping}";
            // Paragraph format is copied before SetMapping and restored afterwards, so binding the
            // control leaves the surrounding layout as it was.
            var originalParagraphFormat = contentControl.Range.ParagraphFormat.Duplicate;
            contentControl.XMLMapping.SetMapping(xmlMapPath, $"xmlns:ns0='{xmlConfig.XmlNameSpace}'", customPart);
            contentControl.Range.ParagraphFormat = originalParagraphFormat;
            // Repeating sections take the caller's title and have no fieldName in their tag. Field
            // controls are titled "RPT " plus the property name and, except check boxes, made multi-line.
            var isRepeatingSection = contentControl.Type == WdContentControlType.wdContentControlRepeatingSection;
            var title = isRepeatingSection ? tableFieldInfo.Title : $"RPT {tableFieldInfo.PropertyName}";
            contentControl.Title = title;

            // The tag records the table, field Id, the XPath Word reports after mapping, and the
            // mapping details; fileOrder is always written as an empty string.
            var tag = new JObject
            {
                { "tableId", tableFieldInfo.TableId },
                { "fileOrder", string.Empty },
                { "Id", id },
                { "xPath", contentControl.XMLMapping.XPath },
                { "type", "LEAPTableField" },
                { "mapping", tableFieldInfo.Mapping },
                { "mappingType", tableFieldInfo.MappingType.ToString() }
            };

            if (!isRepeatingSection)
            {
                tag.Add("fieldName", tableFieldInfo.PropertyName);
            }

            contentControl.Tag = JsonConvert.SerializeObject(tag);

            if (!isRepeatingSection && contentControl.Type != WdContentControlType.wdContentControlCheckBox)
            {
                contentControl.MultiLine = true;
            }

            // Every control gets the same placeholder text, so an empty bound value does not show
            // Word's default prompt.
            contentControl.SetPlaceholderText(null, null, PLACEHOLDERTEXT);
        }

        private string EscapeBracketsInPropertyName(string propertyName)
        {
            // Escapes each [ and ] with a fixed token, e.g. "Item[2]" becomes
            // "Item_x005B_2_x005D_", so the name stays a single XPath step.
            return propertyName.Replace("[", "_x005B_").Replace("]", "_x005D_");
        }

        private void ValidateRepeatingSection(FindRepeatingSectionResult findResult, TableFieldInfo tableFieldInfo, Range oRange)
        {
            // Throws only when a section was found and has a non-blank mapping that differs from
            // the new field's; a found section with a blank mapping is accepted.
            if (findResult.IsFound && !string.IsNullOrWhiteSpace(findResult.Mapping) && findResult.Mapping != tableFieldInfo.Mapping)
            {
                throw new System.ApplicationException("Cannot mix repeating sections from different table. Current repeating section is " + findResult.Mapping);
            }
        }
    }
}
