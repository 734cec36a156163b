/*
 * Repairs Calc entries in the document's AlbeRels custom XML part whose Mapping attribute is empty
 * or absent. For each such entry with an Id, a calc service computes a path from the entry's table
 * id, field id and file order. A non-empty result is written into the element and saved to the
 * data store, and an empty result removes the entry from the store. After every entry is handled,
 * each repaired Id is matched to a content control whose tag contains it, and the mapping property
 * inside that tag's JSON is rewritten.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ValbeLio.Api.Model;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace ElriZa.Services.FixFieldBindings
{
    public class EmptyFieldMappingFixer
    {
        private readonly ILogger _logger;

        public EmptyFieldMappingFixer()
        {
            _logger = LoggerFactory.Create<EmptyFieldMappingFixer>();
        }

        /// <summary>
        /// Does nothing beyond the cancellation check when the document has no AlbeRels part.
        /// </summary>
        public async Task FixEmptyMatterFieldMappings(ITalveRexumentInfo documentInfo, CancellationToken ct)
        {
            ct.ThrowIfCancellationRequested();
            WordDocumentDataStore xp = new WordDocumentDataStore(documentInfo.WordDocument);
            XElement albeRelsXmlPart = xp.Get(XmlConverterFactory.AlbeRelsConfig.XmlNameSpace);
            if (albeRelsXmlPart != null)
            {
                // Maps Id to computed mapping. A second element with the same Id makes Add throw,
                // and the catch below logs it, after that element's store update has already
                // happened.
                Dictionary<string, string> dictMappings = new Dictionary<string, string>();
                foreach (XElement alberelElement in albeRelsXmlPart.Elements())
                {
                    ct.ThrowIfCancellationRequested();
                    try
                    {
                        // Elements without an Id, with a MappingType other than Calc, or with a
                        // non-empty Mapping are left untouched.
                        string mappingType = alberelElement.Attribute("MappingType")?.Value;
                        string id = alberelElement.Attribute("Id")?.Value;

                        if (!string.IsNullOrEmpty(id))
                        {
                            if (mappingType == MappingType.Calc.ToString())
                            {
                                XAttribute mapping = alberelElement.Attribute("Mapping");
                                if (string.IsNullOrEmpty(mapping?.Value))
                                {
                                    string calculatedMapping = await FixEmptyMapping(documentInfo, xp, alberelElement, id, mapping);
                                    if (string.IsNullOrEmpty(calculatedMapping))
                                    {
                                        // An entry whose mapping cannot be computed is removed
                                        // from the store by its Id.
                                        xp.Remove(XmlConverterFactory.AlbeRelsConfig, id);
                                    }
                                    else
                                    {
                                        dictMappings.Add(id, calculatedMapping);
                                    }                                    
                                }
                            }
                        }
                    }
                    catch (Exception exe)
                    {
                        _logger.Error(exe);
                    }
                }
                // Tags are rewritten only after the whole part has been processed, and only when
                // at least one mapping was computed.
                if (dictMappings.Count > 0)
                {
                    FixEmptyMappingsOnTag(documentInfo, dictMappings);
                }
            }
        }

        /// <summary>
        /// Matching is a plain substring search for "Id":"&lt;id&gt;" in compact JSON, so only the
        /// first such control is updated, and a tag with spaces around the colon would not match.
        /// The tag is serialized again without formatting.
        /// </summary>
        private void FixEmptyMappingsOnTag(ITalveRexumentInfo documentInfo, Dictionary<string, string> dictMappings)
        {
            JObjectReader jObjectReader = new JObjectReader();
            var contentControls = ContentControlUtils.GetAllContentControls(documentInfo.WordDocument);
            foreach (var kvp in dictMappings)
            {
                var cc = contentControls.FirstOrDefault(a => a.Tag != null && a.Tag.Contains($"\"Id\":\"{kvp.Key}\""));
                if (cc != null)
                {
                    var tag = ContentControlUtils.ParseContentControlTag(cc.Tag);
                    jObjectReader.WriteProperty(tag, "mapping", kvp.Value);
                    cc.Tag = tag.ToString(Newtonsoft.Json.Formatting.None);
                }
            }
        }

        /// <summary>
        /// Returns null when TableId or FieldId is missing; otherwise returns whatever the service
        /// gives. A missing FileOrder defaults to "1", and a non-numeric one makes Convert.ToInt32
        /// throw, which the caller logs. The Api service is used when UseRenraRiaServices is set;
        /// otherwise the WebSocket service is used.
        /// </summary>
        private async Task<string> FixEmptyMapping(ITalveRexumentInfo documentInfo, IDataStore store, XElement alberelElement, string id, XAttribute mapping)
        {
            string calculatedMappingValue = null;
            string tableId = alberelElement.Attribute("TableId")?.Value;
            string fieldId = alberelElement.Attribute("FieldId")?.Value;
            string fileOrder = alberelElement.Attribute("FileOrder")?.Value;
            if (!string.IsNullOrEmpty(tableId) && !string.IsNullOrEmpty(fieldId))
            {
                if (string.IsNullOrEmpty(fileOrder))
                {
                    fileOrder = "1";
                }
                ICalcApiService calcService = ServiceLocator.Resolve<LocalCalcServiceFactory>().Resolve(documentInfo.UseRenraRiaServices ? ElriZa.Services.Contracts.Enums.CommunicationServiceType.Api : ElriZa.Services.Contracts.Enums.CommunicationServiceType.WebSocket);
                var fieldDefinition = new FieldDefinition() { TableId = tableId, FieldId = fieldId, FileOrder = Convert.ToInt32(fileOrder) };
                calculatedMappingValue = await calcService.GetJsPath(documentInfo.Token, fieldDefinition);
                if (!string.IsNullOrEmpty(calculatedMappingValue))
                {
                    // Creates the Mapping attribute when absent or overwrites it, then saves the
                    // whole element to the store under its Id as unformatted XML.
                    if (mapping == null)
                    {
                        mapping = new XAttribute("Mapping", calculatedMappingValue);
                        alberelElement.Add(mapping);
                    }
                    else
                    {
                        mapping.Value = calculatedMappingValue;
                    }
                    store.AddOrUpdate(XmlConverterFactory.AlbeRelsConfig, id, alberelElement.ToString(SaveOptions.DisableFormatting));
                }
            }
            return calculatedMappingValue;
        }
    }
}
