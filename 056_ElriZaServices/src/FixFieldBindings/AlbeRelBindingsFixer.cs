/*
 * Walks the content controls of a Word document, skips any already bound to XML, and turns the
 * JSON tag of each control whose xPath starts with "//AlbeRel" into an AlbeRel field bundle. The
 * bundles go to FieldMappingValidator as one batch. Each valid bundle's value is then formatted
 * for the region and currency, written into the document's custom XML, and bound to its control by
 * xPath. Each invalid bundle has its control text replaced with a marker. The strings from the
 * validator's GetChangedFields are returned to the caller.
 */
using ElriZa.Content.Interop;
using ElriZa.Content.SelriTixter;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Logging;
using ElriZa.Services.Contracts;
using ElriZa.Content.Contracts.Models;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace ElriZa.Services.FixFieldBindings
{
    public class AlbeRelBindingsFixer
    {
        /// <summary>
        /// Text written into a control whose bundle fails validation, so the gap shows in the
        /// document itself.
        /// </summary>
        public const string INVALID_FIELD = "**Missing Field**";
        private readonly ILogger _logger;

        public AlbeRelBindingsFixer()
        {
            _logger = LoggerFactory.Create<AlbeRelBindingsFixer>();
        }

        /// <summary>
        /// Gathers every content control in the document and hands them to the list overload.
        /// </summary>
        public async Task<List<string>> FixBinding(ITalveRexumentInfo documentInfo, string region, string currencyCode, CancellationToken ct)
        {
            var contentControls = ContentControlUtils.GetAllContentControls(documentInfo.WordDocument);
            return await FixBinding(documentInfo, contentControls, region, currencyCode, ct);
        }

        /// <summary>
        /// Returns an empty list at once when no controls are given; cancellation is checked on
        /// entry and before each control.
        /// </summary>
        public async Task<List<string>> FixBinding(ITalveRexumentInfo documentInfo, IList<ContentControl> contentControls, string region, string currencyCode, CancellationToken ct)
        {
            ct.ThrowIfCancellationRequested();
            var effectedFields = new List<string>();
            var cContentControls = contentControls;
            if (cContentControls.Count == 0)
            {
                return effectedFields;
            }

            var jObjectsReader = new JObjectReader();
            var fieldsToBeProcessed = new List<ContentControlFieldBundle>();
            foreach (var contentControl in cContentControls)
            {
                if (ct.IsCancellationRequested)
                {
                    ct.ThrowIfCancellationRequested();
                }

                // Any exception for a single control is swallowed, so that control is skipped and
                // the loop continues. Examples are a tag without xPath, where StartsWith on null
                // throws, or a mapping type that Enum.Parse rejects.
                try
                {
                    // Controls already bound to XML are left alone, so running the fixer again
                    // does not rebind them.
                    if (contentControl.XMLMapping.IsMapped)
                    {
                        continue;
                    }
                    JObject tag = ContentControlUtils.ParseContentControlTag(contentControl.Tag);
                    if (tag != null)
                    {
                        string xPath = jObjectsReader.ReadProperty(tag, "xPath");
                        // Only controls whose xPath points at a AlbeRel node are processed.
                        if (xPath.StartsWith("//AlbeRel"))
                        {
                            bool isRichText = contentControl.Type == WdContentControlType.wdContentControlRichText;
                            // A control counts as inside a conditional field only if its direct
                            // parent control is conditional; top-level controls get false.
                            bool isInConditionalField = contentControl.ParentContentControl != null ? ContentControlUtils.IsConditionalField(contentControl.ParentContentControl) : false;
                            var albeRel = ConvertTagToAlbeRel(jObjectsReader, tag, isRichText, isInConditionalField);
                            if (albeRel != null)
                            {
                                var bundle = new ContentControlFieldBundle()
                                {
                                    ContentControl = contentControl,
                                    Field = albeRel,
                                    Xpath = xPath,
                                    MappingType = albeRel.MappingType.ToString(),
                                    Mapping = albeRel.Mapping,
                                    Format = albeRel.Format
                                };
                                fieldsToBeProcessed.Add(bundle);
                            }
                        }
                    }
                }

                catch (Exception)
                {
                }
            }         

            // ValidateMappings runs over the whole batch and is awaited before binding. Binding
            // relies on each bundle's IsValid and Value, which this class never sets itself.
            FieldMappingValidator validator = new FieldMappingValidator();
            await validator.ValidateMappings(documentInfo, fieldsToBeProcessed);

            BindContentControls(documentInfo, fieldsToBeProcessed, region, currencyCode);
            effectedFields = validator.GetChangedFields(fieldsToBeProcessed);
            return effectedFields;
        }


        /// <summary>
        /// The services and formatter are built once per call and shared by all bundles.
        /// </summary>
        private void BindContentControls(ITalveRexumentInfo documentInfo, IList<ContentControlFieldBundle> bundles, string region, string currencyCode)
        {
            var cs = new ContentControlService();
            var fs = new SelriTixService(region, currencyCode);
            var lf = new SelriTixter(fs.GetCultureString());
            var currencySymbol = fs.GetCurrencySymbol();
            var xmlNameSpace = XmlConverterFactory.AlbeRelsConfig.XmlNameSpace;
            foreach (var bundle in bundles)
            {
                if (bundle.IsValid)
                {
                    AlbeRel field = (AlbeRel)bundle.Field;
                    field.RawValue = bundle.Value;
                    // Formatting is applied only when both Format and Value are non-blank;
                    // otherwise Value passes through unchanged, so an empty value stays empty.
                    // RawValue keeps the unformatted value either way.
                    string newValue = string.IsNullOrWhiteSpace(bundle.Format) || string.IsNullOrWhiteSpace(bundle.Value) ? bundle.Value : lf.GetFormattedValue(bundle.Value, bundle.Format, currencySymbol);
                    if (field.IsRichText)
                    {
                        // Rich text controls get their value converted to OOXML before it is
                        // stored.
                        field.Value = AlbeRel.TransformToRichTextOOXml(newValue);
                    }
                    else
                    {
                        field.Value = newValue;
                    }
                    // The field is written to the custom XML first; the control is then bound by
                    // the bundle's xPath in the AlbeRels namespace.
                    cs.AddAlbeRelCustomXml(documentInfo.WordDocument, field);
                    cs.BindContentControl(documentInfo.WordDocument, bundle.ContentControl, bundle.Xpath, xmlNameSpace);
                }
                else
                {
                    try
                    {
                        // Setting the text through Word interop can throw; the error is logged and
                        // the loop moves on to the next bundle.
                        bundle.ContentControl.Range.Text = INVALID_FIELD;
                    } catch (Exception exe)
                    {
                        _logger.Error(exe);
                    }
                }
            }
        }

        /// <summary>
        /// Reads the tag's properties into a new AlbeRel. If mappingType is blank, the jsPath
        /// property is read instead, and the result is parsed as a MappingType name. A missing or
        /// unknown name makes Enum.Parse throw, which the caller's catch absorbs. Value and
        /// RawValue start as empty strings.
        /// </summary>
        private AlbeRel ConvertTagToAlbeRel(JObjectReader jObjectReader, JObject tag, bool isRichText, bool isInConditionalField)
        {
            string id = jObjectReader.ReadProperty(tag, "Id");
            string mappingType = jObjectReader.ReadProperty(tag, "mappingType");
            if (string.IsNullOrWhiteSpace(mappingType))
            {
                mappingType = jObjectReader.ReadProperty(tag, "jsPath");
            }
            string mapping = jObjectReader.ReadProperty(tag, "mapping");
            string format = jObjectReader.ReadProperty(tag, "format");
            var field = new AlbeRel()
            {
                Id = id,
                IsRichText = isRichText,
                MappingType = (MappingType)Enum.Parse(typeof(MappingType), mappingType),
                Mapping = mapping,
                IsInConditionalField = isInConditionalField,
                Format = format,
                Value = "",
                RawValue=""
            };

            // Only Calc fields carry table id, field id and file order, which are the inputs used
            // elsewhere to compute a mapping.
            if (field.MappingType == MappingType.Calc)
            {
                string fieldId = jObjectReader.ReadProperty(tag, "fieldId");
                string tableId = jObjectReader.ReadProperty(tag, "tableId");
                string fileOrder = jObjectReader.ReadProperty(tag, "fileOrder");
                field.TableId = tableId;
                field.FieldId = fieldId;
                field.FileOrder = fileOrder;
            }
            return field;
        }

    }
}
