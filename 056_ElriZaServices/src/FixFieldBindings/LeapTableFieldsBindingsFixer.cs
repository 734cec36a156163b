/*
 * Finds repeating-section content controls whose JSON tag has "type" LEAPTableField, bundles each
 * with its tag's xPath, mappingType and mapping, and passes the bundles to FieldMappingValidator.
 * CreateTableField then builds a LeapTableField from the columns found in the section's first
 * item. BindContentControls either adds that field as custom XML and binds each column control, or
 * overwrites the section's table-field controls with a marker text. FixBinding handles only
 * sections with no XML mapping. UpdateBinding renames one column in sections whose mapping matches
 * a field id and then runs the same validate, create and bind steps.
 */
using ElriZa.Content.Interop;
using ElriZa.Content.SelriTixter;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace ElriZa.Services.FixFieldBindings
{
    /// <summary>
    /// A service that checks all repeating sections of a document
    /// and all fields inside to make sure all fields are correctly bound
    /// to custom document fragments.
    /// </summary>
    public class LeapTableFieldsBindingsFixer
    {
        /// <summary>
        /// Marker text written into every table-field control of a section whose bundle is invalid
        /// after CreateTableField.
        /// </summary>
        public const string INVALID_FIELD = "**Missing Field**";
        /// <summary>
        /// The tag "type" value shared by a table section and by the column controls inside its
        /// items.
        /// </summary>
        public const string FIELDTYPE_TABLE_FIELD = "LEAPTableField";

        /// <summary>
        /// Used only in FlagInvalidFields, to log a failed text write.
        /// </summary>
        private readonly ILogger _logger;

        public LeapTableFieldsBindingsFixer()
        {
            _logger = LoggerFactory.Create<LeapTableFieldsBindingsFixer>();
        }

        /// <summary>
        /// Runs the overload below on every repeating section found in the Word document.
        /// </summary>
        public async Task<List<string>> FixBinding(ITalveRexumentInfo documentInfo, string region, string currencyCode, CancellationToken ct)
        {
            var repeatingSectionContentControls = ContentControlUtils.GetRepeatingSectionContentControls(documentInfo.WordDocument);
            return await FixBinding(documentInfo, repeatingSectionContentControls, region, currencyCode, ct);
        }

        /// <summary>
        /// Validation runs before CreateTableFields, and CreateTableFields before binding.
        /// CreateTableField builds a field only while bundle.IsValid is true, and binding casts
        /// bundle.Field for valid bundles, so this order must be kept.
        /// </summary>
        public async Task<List<string>> FixBinding(ITalveRexumentInfo documentInfo, IList<ContentControl> repeatingSectionContentControls, string region, string currencyCode, CancellationToken ct)
        {
            // The token is checked here and once per section in the loop. It is not passed to the
            // validator, creation or binding steps.
            ct.ThrowIfCancellationRequested();
            var output = new List<string>();
            // With no sections, an empty list is returned and no validator or service is created.
            if (repeatingSectionContentControls.Count == 0)
            {
                return output;
            }

            var objectReader = new JObjectReader();
            var fieldsToBeProcessed = new List<ContentControlFieldBundle>();
            foreach (var cc in repeatingSectionContentControls)
            {
                if (ct.IsCancellationRequested)
                {
                    ct.ThrowIfCancellationRequested();
                }

                // Sections that already have an XML mapping are left alone. So are sections whose
                // tag does not parse.
                if (!cc.XMLMapping.IsMapped)
                {
                    var tag = ContentControlUtils.ParseContentControlTag(cc.Tag);
                    if (tag != null)
                    {
                        var type = objectReader.ReadProperty(tag, "type");
                        if (type != FIELDTYPE_TABLE_FIELD)
                        {
                            continue;
                        }

                        var xpath = objectReader.ReadProperty(tag, "xPath");
                        var mappingType = objectReader.ReadProperty(tag, "mappingType");
                        var mapping = objectReader.ReadProperty(tag, "mapping");
                        // The parsed tag is kept whole so that CreateTableField can later read Id,
                        // tableId and fieldId from it.
                        var bundle = new ContentControlFieldBundle
                        {
                            ContentControl = cc,
                            Xpath = xpath,
                            MappingType = mappingType,
                            Mapping = mapping,
                            Tag = tag
                        };

                        fieldsToBeProcessed.Add(bundle);
                    }
                }
            }

            var validator = new FieldMappingValidator();
            await validator.ValidateMappings(documentInfo, fieldsToBeProcessed);
            CreateTableFields(objectReader, fieldsToBeProcessed, region, currencyCode);

            var contentControlService = new ContentControlService();
            BindContentControls(contentControlService, documentInfo, fieldsToBeProcessed);
            // The result replaces the empty list; the validator decides which fields count as
            // changed.
            output = validator.GetChangedFields(fieldsToBeProcessed);
            return output;
        }

        /// <summary>
        /// For each valid bundle, the LeapTableField is added as custom XML first, and then each
        /// column control is bound to its Xpath under the namespace from
        /// XmlConverterFactory.LeapTableFieldsConfig. Invalid bundles get the marker text instead
        /// of bindings.
        /// </summary>
        private void BindContentControls(ContentControlService contentControlService, ITalveRexumentInfo documentInfo, IList<ContentControlFieldBundle> bundles)
        {
            var ns = XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace;
            foreach (var bundle in bundles)
            {
                if (bundle.IsValid)
                {
                    // The cast holds because CreateTableField assigns Field whenever it finds the
                    // bundle valid, and it always runs before this method.
                    contentControlService.AddLeapTableFieldCustomXml(documentInfo.WordDocument, (LeapTableField)bundle.Field);
                    foreach (var column in bundle.Columns)
                    {
                        contentControlService.BindContentControl(documentInfo.WordDocument, column.ContentControl, column.Xpath, ns);
                    }
                }
                else
                {
                    FlagInvalidFields(bundle);
                }
            }
        }

        /// <summary>
        /// Walks every item of the section, not just the first one that GetColumns reads, so marker
        /// text reaches each row's table-field controls.
        /// </summary>
        private void FlagInvalidFields(ContentControlFieldBundle bundle)
        {
            var objectReader = new JObjectReader();
            var repeatingSection = bundle.ContentControl;
            // Word collections are 1-based, so i runs from 1 through Count.
            for (int i = 1; i <= repeatingSection.RepeatingSectionItems.Count; i++)
            {
                foreach (ContentControl c in repeatingSection.RepeatingSectionItems[i].Range.ContentControls)
                {
                    // Controls that are themselves repeating sections are not overwritten.
                    if (c.Type != WdContentControlType.wdContentControlRepeatingSection)
                    {
                        var tag = ContentControlUtils.ParseContentControlTag(c.Tag);
                        if (tag != null)
                        {
                            var type = objectReader.ReadProperty(tag, "type");
                            if (type == FIELDTYPE_TABLE_FIELD)
                            {
                                try
                                {
                                    // A failed write is logged and the loop moves on to the next
                                    // control, so one failure does not stop the rest.
                                    c.Range.Text = INVALID_FIELD;
                                }
                                catch (Exception e)
                                {
                                    _logger.Error(e);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// One format service and one formatter are built from region and currency and shared by
        /// all bundles in the call.
        /// </summary>
        private void CreateTableFields(JObjectReader jObjectReader, IList<ContentControlFieldBundle> bundles, string region, string currencyCode)
        {
            var fieldFormatConfig = new SelriTixService(region, currencyCode);
            var fieldFormatter = new Content.SelriTixter.SelriTixter(fieldFormatConfig.GetCultureString());
            foreach (var bundle in bundles)
            {
                CreateTableField(jObjectReader, bundle, fieldFormatConfig, fieldFormatter);
            }
        }


        /// <summary>
        /// Public, with refreshColumns, so a caller that has already prepared bundle.Columns can
        /// keep them; UpdateBinding passes false to keep its renamed columns.
        /// </summary>
        public void CreateTableField(JObjectReader jObjectReader, ContentControlFieldBundle bundle, SelriTixService fieldFormatConfig, Content.SelriTixter.SelriTixter fieldFormatter, bool refreshColumns = true)
        {
            if (refreshColumns)
                bundle.Columns = GetColumns(jObjectReader, bundle.ContentControl);

            // A section with no usable columns is marked invalid, so BindContentControls flags it
            // instead of binding it.
            if (bundle.Columns.Count == 0)
            {
                bundle.IsValid = false;
            }

            if (bundle.IsValid)
            {
                // Enum.Parse throws if the tag's mappingType is null or is not a member name of
                // MappingType, and that exception leaves this method.
                var field = new LeapTableField
                {
                    Id = jObjectReader.ReadProperty(bundle.Tag, "Id"),
                    TableId = jObjectReader.ReadProperty(bundle.Tag, "tableId"),
                    FieldId = jObjectReader.ReadProperty(bundle.Tag, "fieldId"),
                    MappingType = (Content.Contracts.Models.MappingType)Enum.Parse(typeof(Content.Contracts.Models.MappingType), bundle.MappingType),
                    AddAllColumns = false,
                    TitleCaseColumnNames = false,
                    Mapping = bundle.Mapping
                };
                ContentControl cc = bundle.ContentControl;
                // Only the direct parent control is checked for being a conditional field.
                var isInConditionalField = cc.ParentContentControl != null ? ContentControlUtils.IsConditionalField(cc.ParentContentControl) : false;
                field.IsInConditionalField = isInConditionalField;
                // A single ItemFieldsCollection forms the empty row. Each distinct column name
                // gets an empty value and a format, and the first column with a given name wins.
                // Example: columns Amount("C"), Amount(""), Date("") give FieldList {Amount:"",
                // Date:""} and FieldFormatList {Amount:"C", Date:"null"}.
                var emptyFields = new ItemFieldsCollection();
                field.EmptyValue.Add(emptyFields);
                foreach (var column in bundle.Columns)
                {
                    if (!field.EmptyValue.FirstOrDefault().FieldList.ContainsKey(column.ColumnName))
                    {
                        field.EmptyValue.FirstOrDefault().FieldList.Add(column.ColumnName, string.Empty);
                        // A blank format is stored as the literal string "null", not as a null
                        // reference.
                        var fieldFormat = string.IsNullOrWhiteSpace(column.Format) ? "null" : column.Format;
                        field.FieldFormatList.Add(column.ColumnName, fieldFormat);
                    }
                }
                // The currency symbol comes from the same region and currency settings as the
                // formatter's culture.
                field.SetValue(fieldFormatter, bundle.Value, fieldFormatConfig.GetCurrencySymbol());
                bundle.Field = field;

            }
        }

        /// <summary>
        /// Only the first repeating item (Word index 1) is read for columns. Zero items, or no
        /// table-field controls with a non-blank fieldName, give an empty list, which makes the
        /// bundle invalid.
        /// </summary>
        IList<ColumnBundle> GetColumns(JObjectReader jObjectReader, ContentControl repeatingSection)
        {
            var output = new List<ColumnBundle>();
            if (repeatingSection.RepeatingSectionItems.Count == 0)
            {
                return output;
            }
            foreach (ContentControl c in repeatingSection.RepeatingSectionItems[1].Range.ContentControls)
            {
                var tag = ContentControlUtils.ParseContentControlTag(c.Tag);
                if (tag != null)
                {
                    var type = jObjectReader.ReadProperty(tag, "type");
                    if (type == FIELDTYPE_TABLE_FIELD)
                    {
                        var xpath = jObjectReader.ReadProperty(tag, "xPath");
                        var columnName = jObjectReader.ReadProperty(tag, "fieldName");
                        var format = jObjectReader.ReadProperty(tag, "format");

                        if (!string.IsNullOrWhiteSpace(columnName))
                        {
                            var column = new ColumnBundle
                            {
                                ColumnName = columnName,
                                ContentControl = c,
                                Xpath = xpath,
                                Format = format
                            };
                            output.Add(column);
                        }
                    }
                }
            }

            return output;
        }

        /// <summary>
        /// Unlike FixBinding, this does not skip sections that are already mapped; it filters them
        /// by mapping equal to fieldId. Every column named oldName in those sections is renamed,
        /// and then the sections go through validation, field creation with the renamed columns,
        /// and binding.
        /// </summary>
        public async Task<List<string>> UpdateBinding(ITalveRexumentInfo documentInfo, string region, string currencyCode, string fieldId, string oldName, string newName, CancellationToken ct)
        {
            ct.ThrowIfCancellationRequested();
            var fieldFormatConfig = new SelriTixService(region, currencyCode);
            var fieldFormatter = new Content.SelriTixter.SelriTixter(fieldFormatConfig.GetCultureString());
            var objectReader = new JObjectReader();
            var output = new List<string>();
            var repeatingSectionContentControls = ContentControlUtils.GetRepeatingSectionContentControls(documentInfo.WordDocument);
            if (repeatingSectionContentControls.Count == 0)
            {
                return output;
            }

            var fieldsToBeProcessed = new List<ContentControlFieldBundle>();
            foreach (var cc in repeatingSectionContentControls)
            {
                if (ct.IsCancellationRequested)
                {
                    ct.ThrowIfCancellationRequested();
                }

                var tag = ContentControlUtils.ParseContentControlTag(cc.Tag);
                if (tag != null)
                {
                    var type = objectReader.ReadProperty(tag, "type");
                    if (type != FIELDTYPE_TABLE_FIELD)
                    {
                        continue;
                    }

                    var xpath = objectReader.ReadProperty(tag, "xPath");
                    var mappingType = objectReader.ReadProperty(tag, "mappingType");
                    var mapping = objectReader.ReadProperty(tag, "mapping");
                    //updating field to check
                    if (mapping == fieldId)
                    {
                        // The columns are read once here, and the same list objects are renamed
                        // and then stored in the bundle.
                        var columns = GetColumns(objectReader, cc);
                        foreach (var column in columns)
                        {
                            if (column.ColumnName == oldName)
                            {
                                column.ColumnName = newName;
                                // string.Replace swaps every occurrence, so with oldName "Amt" and
                                // newName "Cost", "/Row/AmtTotal" becomes "/Row/CostTotal".
                                column.Xpath = column.Xpath.Replace(oldName, newName);
                                column.ContentControl.Title = "RPT " + newName;
                                // The tag's xPath is rebuilt from the control's current
                                // XMLMapping.XPath, not from the tag's own xPath that column.Xpath
                                // was read from.
                                var xml = column.ContentControl.XMLMapping.XPath;
                                xml = xml.Replace(oldName, newName);
                                var ccTag = ContentControlUtils.ParseContentControlTag(column.ContentControl.Tag);
                                objectReader.WriteProperty(ccTag, "xPath", xml);
                                objectReader.WriteProperty(ccTag, "fieldName", newName);
                                // The edited tag is serialized back to JSON with Json.NET, so
                                // later tag parses see the new xPath and fieldName.
                                column.ContentControl.Tag = JsonConvert.SerializeObject(ccTag);
                            }
                        }
                        // The bundle is built once per section and holds the section's columns list.
                        var bundle = new ContentControlFieldBundle
                        {
                            ContentControl = cc,
                            Xpath = xpath,
                            MappingType = mappingType,
                            Mapping = mapping,
                            Tag = tag,
                            Columns = columns
                        };

                        fieldsToBeProcessed.Add(bundle);
                    }
                }
            }

            var validator = new FieldMappingValidator();
            await validator.ValidateMappings(documentInfo, fieldsToBeProcessed);
            foreach (var bundle in fieldsToBeProcessed)
            {
                // Passing false keeps the renamed column list instead of reading the section's
                // first item again.
                CreateTableField(objectReader, bundle, fieldFormatConfig, fieldFormatter, false);
            }

            var contentControlService = new ContentControlService();
            BindContentControls(contentControlService, documentInfo, fieldsToBeProcessed);
            output = validator.GetChangedFields(fieldsToBeProcessed);
            return output;
        }
    }
}
