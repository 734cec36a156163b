/*
 * Reads and applies display formats for document fields, covering both content controls and legacy
 * Word fields. Values are formatted through a culture-aware SelriTixter created in the
 * constructor. GetFormatString finds the current format in a control's JSON tag, in the AlbeRel or
 * LeapTableField stored in the document's data store, or in a field's switch text.
 * FormatContentControl rewrites mapped controls through their custom XML nodes and the tag's
 * format property, and unmapped controls through their visible text; FormatMergefield replaces a
 * field's switches and updates the field. Tag JSON is read and written through an IJObjectReader
 * resolved from the ServiceLocator.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Word = Microsoft.Office.Interop.Word;
using Microsoft.Office.Core;
using Newtonsoft.Json.Linq;
using ElriZa.Content.Repository;
using ElriZa.Content.SelriTixter;
using ElriZa.Utilities.Extensions;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Content.Models;

namespace ElriZa.Services
{
    public class FieldFormatService : IFieldFormatService
    {
        private const string LEAPTABLEFIELD = "LEAPTableField";
        private const string TABLE_FIELD_TYPE = "LEAPTableField";
        private readonly ILogger _logger;
        private ISelriTixter _fieldFormatter;
        /// <summary>
        /// Escapes for '[' and ']' in XML element names, written in the _xHHHH_ form with the
        /// characters' hex code points.
        /// </summary>
        private const string OPEN_SQUARE_BRACKET = "_x005B_";
        private const string CLOSE_SQUARE_BRACKET = "_x005D_";

        public FieldFormatService()
        {
            _logger = LoggerFactory.Create<FieldFormatService>();
            var service = ServiceLocator.Resolve<ISelriTixService>();
            var culture = service.GetCultureString();

            _fieldFormatter = new SelriTixter(culture);
        }

        /// <summary>
        /// Returns the first non-blank format found, checking every content control before any
        /// field; returns an empty string when neither list yields one.
        /// </summary>
        public string GetFormatString(IList<Word.ContentControl> contentControls, IList<Word.Field> fields, ITalveRexumentInfo talveRexumentInfo)
        {
            if (contentControls != null)
            {
                foreach (Word.ContentControl cc in contentControls)
                {
                    var format = GetContentControlFormat(talveRexumentInfo, cc.Tag, IsContentControlInTableField(cc));
                    if (!string.IsNullOrWhiteSpace(format))
                    {
                        return format;
                    }
                }
            }

            if (fields != null)
            {
                foreach (Word.Field field in fields)
                {
                    var format = GetMergefieldFormat(field);
                    if (!string.IsNullOrWhiteSpace(format))
                    {
                        return format;
                    }
                }
            }

            return string.Empty;
        }

        public void FormatContentControls(IList<Word.ContentControl> contentControls, string formatString)
        {
            if (contentControls != null && contentControls.Count > 0)
            {
                foreach (Word.ContentControl cc in contentControls)
                {
                    FormatContentControl(cc, formatString);
                }
            }
        }

        public void FormatLegacyFields(IList<Word.Field> fields, string mergeFieldFormatString)
        {
            if (fields != null && fields.Count > 0)
            {
                foreach (Word.Field field in fields)
                {
                    FormatMergefield(field, mergeFieldFormatString);
                }
            }
        }

        public void FormatContentControl(Word.ContentControl cc, string formatString)
        {
            if (cc.XMLMapping.IsMapped)
            {
                FormatBoundContentControl(cc, formatString);
            }
            else
            {
                FormatUnboundContentControl(cc, formatString);
            }
        }

        public void FormatMergefield(Word.Field field, string formatString)
        {
            // Everything from the first backslash on is dropped, so existing switches are replaced
            // rather than added to. For example, "MERGEFIELD Amount \# 0" becomes "MERGEFIELD
            // Amount " followed by formatString.
            var code = field.Code.Text;
            int index = code.IndexOf('\\');
            if (index != -1)
            {
                code = code.Substring(0, index);
            }

            // FILLIN and ASK fields are unlocked so the new code can be updated, and are locked
            // again afterwards whatever their earlier state.
            if (IsAutoField(field))
            {
                field.Locked = false;
            }

            field.Code.Text = code + formatString;
            field.Update();

            if (IsAutoField(field))
            {
                field.Locked = true;
            }
        }

        private bool IsAutoField(Word.Field field)
        {
            return field.Type == Word.WdFieldType.wdFieldFillIn
                || field.Type == Word.WdFieldType.wdFieldAsk;
        }

        /// <summary>
        /// A JSON tag's own format property wins. Otherwise the Id looks up the stored entity: a
        /// table field's format keyed by the tag's fieldName, or an AlbeRel's Format. Tags that
        /// don't start with '{' yield an empty string, a missing AlbeRel yields null, and any
        /// exception is logged and the value reached so far is returned.
        /// </summary>
        public string GetContentControlFormat(ITalveRexumentInfo documentInfo, string tag, bool isContentControlInTableField)
        {
            var format = string.Empty;
            try
            {
                tag = tag.Trim();
                if (tag.StartsWith("{"))
                {
                    JObject tagObject = JObject.Parse(tag);
                    var tagReader = ServiceLocator.Resolve<IJObjectReader>();
                    var formatTag = tagReader.ReadProperty(tagObject, "format");
                    if (!string.IsNullOrWhiteSpace(formatTag))
                    {
                        format = formatTag;
                    }
                    else
                    {
                        var id = tagReader.ReadProperty(tagObject, "Id");
                        if (!string.IsNullOrWhiteSpace(id))
                        {
                            if (isContentControlInTableField)
                            {
                                var tablefield = GetLeapTableField(documentInfo.WordDocument, id);
                                var fieldName = tagReader.ReadProperty(tagObject, "fieldName");
                                tablefield?.FieldFormatList?.TryGetValue(fieldName, out format);
                            }
                            else
                            {
                                format = GetAlbeRel(documentInfo.WordDocument, id)?.Format;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return format;
        }

        public string GetMergefieldFormat(Word.Field mergefield)
        {
            var format = string.Empty;
            var mergefieldCode = mergefield.Code.Text;
            var index = mergefieldCode.IndexOf('\\');
            if (index > 0)
            {
                // Starting one character before the backslash keeps the preceding character,
                // usually a space. For example, "MERGEFIELD Amount \# 0" gives " \# 0". A
                // backslash at position 0, or no backslash, yields an empty string.
                format = mergefieldCode.Substring(index - 1);
            }

            return format;
        }

        private AlbeRel GetAlbeRel(Word.Document wordDocument, string id)
        {
            // Each lookup builds a fresh data store and repository over the document and asks it
            // for the entity with this Id.
            var store = new WordDocumentDataStore(wordDocument);
            return new EntityRepository<AlbeRel, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<AlbeRel>(), store).Get(id);
        }

        private LeapTableField GetLeapTableField(Word.Document wordDocument, string id)
        {
            var store = new WordDocumentDataStore(wordDocument);
            return new EntityRepository<LeapTableField, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapTableField>(), store).Get(id);
        }

        /// <summary>
        /// Table-field controls are recognised by the type in their tag; all other mapped controls
        /// are handled as AlbeRels.
        /// </summary>
        private void FormatBoundContentControl(Word.ContentControl cc, string formatString)
        {
            if (IsContentControlInTableField(cc))
            {
                FormatTableFieldContentControl(cc, formatString);
            }
            else
            {
                FormatAlbeRelContentControl(cc, formatString);
            }
        }

        private void FormatAlbeRelContentControl(Word.ContentControl cc, string formatString)
        {
            CustomXMLNode albeRelNode = cc.XMLMapping.CustomXMLNode;
            if (cc.XMLMapping != null)
            {
                string xpath = cc.XMLMapping.XPath.ToString();
                // The mapped XPath addresses the AlbeRel element. Its RawValue attribute holds the
                // unformatted value and its Format attribute holds the format, which is created
                // when missing.
                CustomXMLNode albeRelNodeRawValue = albeRelNode.SelectSingleNode(xpath + "/@RawValue");
                CustomXMLNode albeRelNodeFormat = albeRelNode.SelectSingleNode(xpath + "/@Format");

                // Without a RawValue nothing is changed, because there is no source value to
                // reformat.
                if (albeRelNodeRawValue != null)
                {
                    if (albeRelNodeFormat == null)
                    {
                        albeRelNode.AppendChildNode("Format", string.Empty, MsoCustomXMLNodeType.msoCustomXMLNodeAttribute, formatString);
                    }
                    else
                    {
                        albeRelNodeFormat.Text = formatString;
                    }

                    string leaprawValue = albeRelNodeRawValue.Text;

                    // Rich-text controls have special characters decoded from the raw value, which
                    // is then formatted and wrapped as rich-text OOXML; other controls receive the
                    // formatted text as is. Formatting always starts from the raw value, so
                    // repeated formatting does not compound.
                    if (cc.Type == Word.WdContentControlType.wdContentControlRichText)
                    {
                        var decodedValue = leaprawValue.DecodeLeapSpecialCharacters();
                        var newValue = _fieldFormatter.GetFormattedValue(decodedValue, formatString);
                        albeRelNode.Text = AlbeRel.TransformToRichTextOOXml(newValue);
                    }
                    else
                    {
                        var newValue = _fieldFormatter.GetFormattedValue(leaprawValue, formatString);
                        albeRelNode.Text = newValue;
                    }

                    // The tag's format is updated too, so GetContentControlFormat reports the new
                    // format.
                    UpdateTagFormat(cc, formatString);
                }
            }
        }

        private void FormatTableFieldContentControl(Word.ContentControl cc, string formatString)
        {
            string currentControlTitle = cc.Title;
            Word.ContentControl parentContentControl = cc.ParentContentControl;
            // Only a control inside a repeating section is formatted; otherwise the call does
            // nothing.
            if (parentContentControl != null && parentContentControl.Type == Word.WdContentControlType.wdContentControlRepeatingSection)
            {
                // Every row's control for this column is matched by a title equal to this
                // control's title, inside the repeating section.
                IEnumerable<Word.ContentControl> allContentControlsInTableField = parentContentControl.Range.ContentControls.Cast<Word.ContentControl>().Where(c1 => !string.IsNullOrWhiteSpace(c1.Title) && c1.Title == currentControlTitle);
                foreach (Word.ContentControl tableFieldCC in allContentControlsInTableField)
                {
                    // Each row's raw value sits at the row's mapped XPath with Value[1] swapped
                    // for RawValue[1], e.g. "a/Value[1]/b" becomes "a/RawValue[1]/b". The
                    // formatted text then replaces the row's visible text.
                    var control = cc.XMLMapping.CustomXMLPart.SelectSingleNode(tableFieldCC.XMLMapping.XPath.ToString().Replace("/Value[1]/", "/RawValue[1]/"));
                    // Rows lacking a raw value are skipped; the remaining rows are still formatted.
                    if (control == null)
                        continue;
                    var newTadFieldValue = _fieldFormatter.GetFormattedValue(control.Text, formatString);
                    tableFieldCC.Range.Text = newTadFieldValue;
                    UpdateTagFormat(tableFieldCC, formatString);
                }
                // Once all rows are done, the column's format is also stored on the
                // LeapTableField's Formats node.
                UpdateTableFillContentControlFormat(cc, formatString);
            }
        }

        private void UpdateTableFillContentControlFormat(Word.ContentControl contentControl, string formatString)
        {
            // If there is no Formats node for this column, the stored format stays unchanged.
            var selectedXpath = GetTableFillSelectedContentControlXPath(contentControl);
            var node = contentControl.XMLMapping.CustomXMLPart.SelectSingleNode(selectedXpath);
            if (node != null)
            {
                node.Text = formatString;
            }
        }

        private string GetTableFillSelectedContentControlXPath(Word.ContentControl contentControl)
        {
            var taghandler = ServiceLocator.Resolve<IJObjectReader>();
            JObject tagObject = JObject.Parse(contentControl.Tag);
            var id = taghandler.ReadProperty(tagObject, "Id");
            var fieldName = taghandler.ReadProperty(tagObject, "fieldName");
            // Brackets are escaped to match element names. For example, Id "7" with fieldName
            // "Total[1]" gives "//LEAPTableField-7/Formats[1]/Total_x005B_1_x005D_[1]/@Format".
            fieldName = fieldName.Replace("[", OPEN_SQUARE_BRACKET).Replace("]", CLOSE_SQUARE_BRACKET);

            return $"//{LEAPTABLEFIELD}-" + id + "/Formats[1]/" + fieldName + "[1]/@Format";
        }

        /// <summary>
        /// Only JSON tags, which start with '{', get their format property written; the tag is then
        /// reserialized from the parsed object.
        /// </summary>
        private void UpdateTagFormat(Word.ContentControl cc, string formatString)
        {
            var ccTag = cc.Tag;
            if (!string.IsNullOrWhiteSpace(ccTag))
            {
                ccTag = ccTag.Trim();
                if (ccTag.StartsWith("{"))
                {
                    var tag = JObject.Parse(ccTag);
                    var reader = ServiceLocator.Resolve<IJObjectReader>();
                    reader.WriteProperty(tag, "format", formatString);
                    cc.Tag = JsonConvert.SerializeObject(tag);
                }
            }
        }


        /// <summary>
        /// Unmapped controls have no raw value, so the current visible text is what gets formatted.
        /// </summary>
        private void FormatUnboundContentControl(Word.ContentControl cc, string formatString)
        {
            var value = cc.Range.Text;
            var newValue = _fieldFormatter.GetFormattedValue(value, formatString);
            cc.Range.Text = newValue;
        }

        /// <summary>
        /// A tag that is empty or not valid JSON makes the parse throw; the error is logged and the
        /// control is counted as outside a table field.
        /// </summary>
        private bool IsContentControlInTableField(Word.ContentControl cc)
        {
            try
            {
                var tag = JObject.Parse(cc.Tag);
                var tagtype = ServiceLocator.Resolve<IJObjectReader>().ReadProperty(tag, "type");
                if (tagtype == TABLE_FIELD_TYPE)
                {
                    return true;
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return false;
        }
    }
}
