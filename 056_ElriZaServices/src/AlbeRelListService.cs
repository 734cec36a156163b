/*
 * Builds lists of insertable fields for a table, choosing the source by table type. API tables
 * take their fields from the JSON schema and from field records, which are either supplied or
 * fetched from the content service. Other tables take theirs from the table XML, filtered by
 * hidden, deleted, internal, archived and bookmark rules. Every field record goes through
 * CreateAlbeRelFromRecord, which swaps the name for a field alias matched against the matter type
 * and state in the matter XML. With a session and token, object-typed XML fields are replaced by
 * fields built from paths inside their live JSON value, resolved through CalcSharedService.
 * Separate public methods build critical-date fields, firm custom fields and column lists for
 * array-valued fields.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using ValbeLio.Api;
using ValbeLio.Api.Model;

namespace ElriZa.Services
{
    public class AlbeRelListService : IAlbeRelListService
    {
        /// <summary>
        /// Injected collaborators. The logger is the one dependency created in the constructor
        /// instead of injected.
        /// </summary>
        private readonly ILeapPathService _leapPathService;
        private readonly IContentService _contentService;
        private readonly IServiceOptions _serviceOptions;
        private readonly IMatterContextService _matterContextService;
        private readonly ISqliteTableListService _sqliteTableListService;
        private readonly ILogger _logger;

        /// <summary>
        /// The invoice constants feed ReplaceBulkInvoiceFields. They define the placeholder fields
        /// that replace the raw invoice sections and RapidPay footer columns of the BulkInvoice API
        /// table.
        /// </summary>
        private const string INVOICE_APITABLE_CLASSNAME = "BulkInvoice";
        private const string INVOICESECTIONS_TAG = "invoices";
        private const string INVOICESECTIONS_TITLE = "Invoice Sections Placeholder";
        private const string INVOICESECTIONS_PLACEHOLDERTEXT = "--- Invoice Sections ---";
        private const string RAPIDPAYFOOTER_TAG = "rapidpayfooter";
        private const string RAPIDPAYFOOTER_TITLE = "RapidPay Reference Placeholder";
        private const string RAPIDPAYFOOTER_PLACEHOLDERTEXT = "--- RapidPay Reference ---";
        private const string ONLINEPAYMENTSFOOTER_TITLE = "Online Payments Footer";
        private const string ONLINEPAYMENTSFOOTER_PLACEHOLDERTEXT = "--- Online Payments Footer ---";
        /// <summary>
        /// Data type given to generated critical-date and content-app fields. AddContentAppFields
        /// also uses it to pick out the fields to expand.
        /// </summary>
        private const string OBJECT_DATA_TYPE = "Object";
        /// <summary>
        /// Field Type value that separates bookmark fields from ordinary ones, depending on the
        /// insert mode.
        /// </summary>
        private const string BOOKMARK_TYPE = "Bookmark";

        public AlbeRelListService(ILeapPathService leapPathService, IContentService contentService, IServiceOptions serviceOptions, IMatterContextService matterContextService, ISqliteTableListService sqliteTableListService)
        {
            _logger = LoggerFactory.Create<AlbeRelListService>();
            _leapPathService = leapPathService;
            _contentService = contentService;
            _serviceOptions = serviceOptions;
            _matterContextService = matterContextService;
            _sqliteTableListService = sqliteTableListService;
        }

        /// <summary>
        /// The API-table branch is taken only outside Bookmarks mode. Any other case, including an
        /// API table in Bookmarks mode, casts the table to LocalLeapTable and reads its XML
        /// definition.
        /// </summary>
        public List<IAlbeRel> GetAlbeRels(ILeapTable leapTable, bool showHidden, IContext sessionContext, string authToken, bool contentDevelopmentEnabled, string matterId, InsertFieldsMode insertFieldsMode)
        {
            List<IAlbeRel> listOfFields = new List<IAlbeRel>();
            if (leapTable.TableType == "APITable" && (insertFieldsMode != InsertFieldsMode.Bookmarks))
            {
                List<IAlbeRel> listFields = new List<IAlbeRel>();
                if (leapTable.ApiSchema != null)
                {
                    // Schema paths start at the table class. For class "Matter", an object
                    // property "client" holding "name" gives JsPath "apiTables.Matter.client.name"
                    // and DocName "client.name".
                    var startPath = $"apiTables.{leapTable.ClassName}.";
                    var startDocName = string.Empty;
                    this.GetFieldsFromSchema(startPath, startDocName, leapTable.ApiSchema, listFields);
                }

                // This runs before the field records are appended, so its removals only see the
                // schema-derived fields collected so far.
                if (leapTable.ClassName == INVOICE_APITABLE_CLASSNAME)
                {
                    ReplaceBulkInvoiceFields(listFields);
                }

                // The matter XML supplies the matter type and state used to choose field aliases.
                var conditions = new FieldAliasConditions(XMLUtil.LoadXMLFile(_leapPathService.MatterXmlPath(matterId)));
                if (leapTable.Fields != null)
                {
                    foreach (JObject field in leapTable.Fields)
                    {
                        // Each supplied JSON record is turned into the XML shape that
                        // CreateAlbeRelFromRecord reads. A missing or empty JSPath is rebuilt from
                        // the class name and propertyName.
                        XElement x = field.ToObject<XElement>();
                        if (string.IsNullOrEmpty(x.Element("JSPath")?.Value))
                        {
                            x.SetElementValue("JSPath", "apiTables." + leapTable.ClassName + "." + field.Property("propertyName")?.Value.ToString());
                        }
                        LocalAlbeRel f = CreateAlbeRelFromRecord(leapTable.Id, x, conditions);
                        listFields.Add(f);
                    }
                }
                else
                {
                    // With no supplied records, the fields are fetched from the content service,
                    // blocking on the async call.
                    JArray fields = AsyncUtil.RunSync(async () => await _contentService.GetTableFields(authToken, leapTable.Id, false));
                    if (fields != null)
                    {
                        foreach (JObject field in fields)
                        {
                            // Maps the service's camelCase properties onto the element names
                            // CreateAlbeRelFromRecord expects. A missing property yields an
                            // element with empty content.
                            var oField = new XElement("Field",
                                new XElement("FieldId", field.Property("id")?.Value.ToString()),
                                new XElement("TableId", field.Property("tableId")?.Value.ToString()),
                                new XElement("Name", field.Property("name")?.Value.ToString()),
                                new XElement("DocName", field.Property("docName")?.Value.ToString()),
                                new XElement("JSName", field.Property("propertyName")?.Value.ToString()),
                                new XElement("Type", field.Property("type")?.Value.ToString()),
                                new XElement("DataType", field.Property("dataType")?.Value.ToString()),
                                new XElement("Format", field.Property("format")?.Value.ToString()),
                                new XElement("Hidden", field.Property("hidden")?.Value.ToString()),
                                new XElement("DeleteCode", field.Property("deleteCode")?.Value.ToString()),
                                new XElement("JSPath", "apiTables." + leapTable.ClassName + "." + field.Property("propertyName")?.Value.ToString()));

                            LocalAlbeRel f = CreateAlbeRelFromRecord(leapTable.Id, oField, conditions);
                            listFields.Add(f);
                        }
                    }
                }

                // A single sort by display name, so the bulk invoice placeholders are mixed in
                // with the schema and record fields.
                listOfFields = listFields.OrderBy(e => e.Name).ToList();                
            }
            else
            {
                var conditions = new FieldAliasConditions(XMLUtil.LoadXMLFile(_leapPathService.MatterXmlPath(matterId)));
                listOfFields = GetFieldsFromXml((LocalLeapTable)leapTable, showHidden, sessionContext, authToken, contentDevelopmentEnabled, conditions, insertFieldsMode);
            }

            // DefaultFileId holds two parts joined by ';': a table id and a file order. For
            // "12;3", fields of the table whose Id is "12" and FileOrder is "3" get
            // UseDefaultPersonInstance set to true.
            if (!string.IsNullOrWhiteSpace(sessionContext?.DefaultFileId))
            {
                var parts = sessionContext.DefaultFileId.Split(';');
                var firstPart = parts[0];
                var lastPart = parts[1];

                foreach (var field in listOfFields)
                {
                    // Tables "-3" and "2" always get the flag. Every field is assigned, so a false
                    // result overwrites any earlier value.
                    field.UseDefaultPersonInstance = leapTable.Id.Equals("-3") || leapTable.Id.Equals("2") ||
                                                      (leapTable.Id == firstPart && leapTable.FileOrder == lastPart);
                }
            }

            return listOfFields;
        }

        /// <summary>
        /// Adds placeholder fields with fresh GUID ids on each call, then removes the raw invoice
        /// columns they stand in for.
        /// </summary>
        private void ReplaceBulkInvoiceFields(List<IAlbeRel> apiFields)
        {
            apiFields.Add(new PlaceholderField
            {
                Id = Guid.NewGuid().ToString(),
                DocName = INVOICESECTIONS_TAG,
                Name = INVOICESECTIONS_TITLE,
                PlaceholderText = INVOICESECTIONS_PLACEHOLDERTEXT,
                Singleton = true
            });

            apiFields.Add(new PlaceholderField
            {
                Id = Guid.NewGuid().ToString(),
                DocName = RAPIDPAYFOOTER_TAG,
                Name = RAPIDPAYFOOTER_TITLE,
                PlaceholderText = RAPIDPAYFOOTER_PLACEHOLDERTEXT,
                Singleton = true
            });

            // The third placeholder depends on region or country code and reuses the RapidPay
            // DocName with a different title and text.
            if (_serviceOptions.Region.Equals(Region.Eu) || _serviceOptions.Region.Equals(Region.Na) ||
                _leapPathService.CountryCode.Equals(5))
                apiFields.Add(new PlaceholderField
                {
                    Id = Guid.NewGuid().ToString(),
                    DocName = RAPIDPAYFOOTER_TAG,
                    Name = ONLINEPAYMENTSFOOTER_TITLE,
                    PlaceholderText = ONLINEPAYMENTSFOOTER_PLACEHOLDERTEXT,
                    Singleton = true
                });

            // remove these columnns they are added back in above
            var docNamesToBeRemoved = new List<string>
            {
                "InvoiceSections",
                "InvoiceHeader.RapidPay_FooterHTML"
            };

            // Only the first field with each DocName is removed; any further duplicates stay.
            foreach (var docName in docNamesToBeRemoved)
            {
                var itemToRemove = apiFields.FirstOrDefault(a => a.DocName == docName);
                if (itemToRemove != null)
                {
                    apiFields.Remove(itemToRemove);
                }
            }
        }

        /// <summary>
        /// Yields a date field for each critical date, plus a confirm field when it is confirmable.
        /// Any exception is logged and the fields built so far are returned.
        /// </summary>
        public List<IAlbeRel> GetCriticalDatesFields(string matterId, bool useRenraRiaServices)
        {
            _logger.AddMethodName("GetCriticalDatesFields").Debug("Started");
            List<IAlbeRel> criticalDatesFields = new List<IAlbeRel>();
            try
            {
                JToken criticalDates = null;

                // The live matter context or the matter JSON file on disk supplies the data.
                // Either way the result is the criticalDates token.
                if (useRenraRiaServices)
                {
                    criticalDates = _matterContextService.MatterContext.Matter.CriticalDates;
                }
                else
                {
                    criticalDates = JObject.Parse(File.ReadAllText(_leapPathService.MatterJsonPath(matterId)))
                                           .SelectToken("matter.criticalDates");
                }

                // Children().Values() yields the value of each child token. Each one is read both
                // as a CriticalDate and as the raw token whose paths name the fields.
                var jValues = criticalDates.Children().Values();

                foreach (var jValue in jValues)
                {
                    var criticalDate = jValue.ToObject<CriticalDate>();
                    var criticalDateField = CreateDateField(jValue, criticalDate.Name);
                    criticalDatesFields.Add(criticalDateField);

                    if (criticalDate.IsConfirmable)
                    {
                        var confirmedField = CreateConfirmField(jValue, criticalDate.Name);
                        criticalDatesFields.Add(confirmedField);
                    }
                }
                _logger.AddMethodName("GetCriticalDatesFields").ForContext("Number of Fields", criticalDatesFields?.Count()).Debug("Finished");
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }
            return criticalDatesFields;
        }

        public List<IAlbeRel> GetCustomFields()
        {
            // A firm XML with no CustomFields element gives an empty list. Each record must have
            // FieldId, Name, DocName, JSName and Type elements.
            IEnumerable<XElement> elements = XMLUtil.LoadXMLFile(_leapPathService.FirmXMLPath).Element("CustomFields")?.Elements();
            List<IAlbeRel> listOfFields = new List<IAlbeRel>();

            if (elements != null)
            {
                foreach (XElement oRecord in elements)
                {
                    LocalAlbeRel field = new LocalAlbeRel();
                    field.Id = oRecord.Element("FieldId").Value;
                    field.Name = oRecord.Element("Name").Value;
                    field.Hidden = false;
                    field.DocName = oRecord.Element("DocName").Value;
                    // Custom fields are addressed under matter.customFields by JSName, and their
                    // XML Type becomes the field's DataType.
                    field.JsPath = "matter.customFields." + oRecord.Element("JSName").Value;
                    field.DataType = oRecord.Element("Type").Value;
                    listOfFields.Add(field);
                }
            }
            return listOfFields;
        }

        /// <summary>
        /// Id, DocName, JsPath and PropertyName all come from the JSON path of the token's "date"
        /// child.
        /// </summary>
        private IAlbeRel CreateDateField(JToken oToken, string name)
        {
            var date = oToken.SelectToken("date");
            var field = new LocalAlbeRel
            {
                Id = date.Path,
                Hidden = false,
                DataType = OBJECT_DATA_TYPE,
                DocName = date.Path,
                Name = name
            };
            // A path already under matter.criticalDates is kept as is. A shorter path such as
            // "hearing.date" becomes "matter.criticalDates.hearing.date".
            field.JsPath = date.Path.StartsWith("matter.criticalDates.") ? date.Path : "matter.criticalDates." + date.Path;
            field.PropertyName = field.JsPath;

            return field;
        }
        
        /// <summary>
        /// Reads the "confirmed" child. Unlike CreateDateField, its path is used without adding the
        /// matter.criticalDates prefix.
        /// </summary>
        private IAlbeRel CreateConfirmField(JToken oToken, string name)
        {
            var date = oToken.SelectToken("confirmed");
            var field = new LocalAlbeRel
            {
                Id = date.Path,
                Hidden = false,
                DataType = OBJECT_DATA_TYPE,
                DocName = date.Path,
                Name = name + " Confirm",
                JsPath = date.Path
            };
            field.PropertyName = field.JsPath;

            return field;
        }

        /// <summary>
        /// Returns null, not an empty list, unless the schema is an array with at least one item
        /// schema. Only the first item schema's non-hidden property names are used, and they are
        /// sorted.
        /// </summary>
        public List<string> GetFieldColumnsFromFieldSchema(JSchema fieldSchema)
        {
            List<string> fieldColumns = null;
            if (fieldSchema != null)
            {
                if (fieldSchema.Type is JSchemaType.Array && fieldSchema.Items.Count > 0)
                {
                    fieldColumns = new List<string>();
                    foreach (var c in fieldSchema.Items[0].Properties)
                    {
                        if (!c.Value.IsHidden())
                        {
                            fieldColumns.Add(c.Key);
                        }
                    }
                    fieldColumns.Sort();
                }  
            }
            return fieldColumns;
        }

        /// <summary>
        /// Returns null for "[]", blank text, an empty array or text that fails to parse; parse
        /// errors are logged. Columns are the property names of the first element only, in their
        /// JSON order.
        /// </summary>
        public List<string> GetFieldColumnsFromMatterValue(string matterValue)
        {
            List<string> fieldColumns = null;
            var matterValueStr = matterValue;
            if (matterValueStr != "[]" && !string.IsNullOrWhiteSpace(matterValueStr))
            {
                try
                {
                    JArray jArray = JArray.Parse(matterValueStr);
                    if (jArray.Any())
                    {
                        fieldColumns = new List<string>();
                        var jItem = jArray.FirstOrDefault().Children();
                        foreach (JProperty child in jItem)
                        {
                            fieldColumns.Add(child.Name);
                        }
                    }
                }
                catch (Exception e)
                {
                    _logger.Error(e);
                }
            }
            return fieldColumns;
        }

        /// <summary>
        /// Walks the schema depth-first. Object properties add their key to both the path and the
        /// name prefix and are not fields themselves. Every other non-hidden property becomes one
        /// field.
        /// </summary>
        private void GetFieldsFromSchema(string pathStart, string namePrefix, JSchema currentSchema, List<IAlbeRel> listFields)
        {
            foreach (KeyValuePair<string, JSchema> oFound in currentSchema.Properties)
            {
                if (oFound.Value != null)
                {
                    // JSchemaType is a flags value, so only a type that is exactly Object is
                    // descended into. A type such as Object plus Null falls to the default case.
                    switch (oFound.Value.Type)
                    {
                        case JSchemaType.Object:
                            string sNewPath = pathStart + oFound.Key + ".";
                            string sNewNamePrefix = namePrefix + oFound.Key + ".";
                            this.GetFieldsFromSchema(sNewPath, sNewNamePrefix, oFound.Value, listFields);
                            break;
                        default:
                            string dataType = string.Empty;
                            // A property with no declared type gets an empty DataType, and one
                            // with no format gets an empty Format.
                            if (oFound.Value.Type != null)
                                dataType = oFound.Value.Type.ToString();
                            string format = string.Empty;
                            if (oFound.Value.Format != null)
                                format = oFound.Value.Format;

                            if (!oFound.Value.IsHidden())
                            {
                                LocalAlbeRel field = new LocalAlbeRel();
                                field.JsPath = pathStart + oFound.Key;
                                field.Id = field.JsPath;
                                field.DocName = namePrefix + oFound.Key;
                                // The schema description is preferred as the display name;
                                // otherwise the key is converted to readable text.
                                if (oFound.Value.Description == null)
                                    field.Name = oFound.Key.ConvertToHumanReadable();
                                else
                                    field.Name = oFound.Value.Description;
                                field.DataType = dataType;
                                field.Format = format;

                                // Array fields keep their schema so GetFieldColumnsFromFieldSchema
                                // can later list their columns.
                                if (oFound.Value.Type is JSchemaType.Array)
                                {
                                    field.FieldSchema = oFound.Value;
                                }

                                var examplesProperty = "examples";
                                if (oFound.Value.ExtensionData.ContainsKey(examplesProperty))
                                {
                                    // A non-array "examples" value is wrapped in a one-item
                                    // JArray, so SampleData is always an array.
                                    field.SampleData = oFound.Value.ExtensionData[examplesProperty] as JArray ?? new JArray(oFound.Value.ExtensionData[examplesProperty]);
                                }
                                listFields.Add(field);
                            }
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Table "-4" and tables without XML yield an empty list. The remaining steps add filtered
        /// table fields, card-based fields, expanded object fields and card custom fields, then
        /// sort by name.
        /// </summary>
        private List<IAlbeRel> GetFieldsFromXml(LocalLeapTable leapTable, bool bShowHidden, IContext sessionContext, string token, bool contentDevelopmentEnabled, FieldAliasConditions conditions, InsertFieldsMode insertFieldsMode)
        {
            if (leapTable.Id == "-4")
            {
                return new List<IAlbeRel>();
            }

            var listFields = new List<IAlbeRel>();
            if (leapTable.TableXml is null)
            {
                return listFields;
            }

            // Non-hidden fields always pass and hidden ones only when bShowHidden is true.
            // DeleteCode must be "0" or empty. Internal and archived fields pass only with content
            // development on. Bookmarks mode keeps only Bookmark fields, and other modes drop
            // them.
            var tableFields =
                leapTable.TableXml.Element("Fields")
                    .Elements("Field")
                    .Where(e => (e.Element("Hidden").Value.ToBoolean() == bShowHidden || !e.Element("Hidden").Value.ToBoolean()) && (e.Element("DeleteCode").Value == "0" || e.Element("DeleteCode").Value == ""))
                    .Where(e => (e.Element("Internal") == null || e.Element("Internal").Value == "false") || contentDevelopmentEnabled)
                    .Where(e => (e.Element("IsArchived") == null || e.Element("IsArchived").Value == "false") || contentDevelopmentEnabled)
                    .Where(e => insertFieldsMode != InsertFieldsMode.Bookmarks ? e.Element("Type").Value != BOOKMARK_TYPE : e.Element("Type").Value == BOOKMARK_TYPE)
                    .OrderBy(e => e.Element("Name").Value)
                    .Select(e => CreateAlbeRelFromRecord(leapTable.Id, e, conditions)).ToList();

            if (tableFields != null)
                listFields.AddRange(tableFields);

            // Card-based tables also take the card table's fields under the same filters, minus
            // JSName values ending in SignatureData. These fields still carry this table's id.
            if (leapTable.BasedOnCard)
            {
                // May be null if the lookup fails, and that null goes straight into TableXmlPath.
                var cardId = GetCardTableId();

                var xmlTableCustomFields = XMLUtil.LoadXMLFile(_leapPathService.TableXmlPath(cardId, contentDevelopmentEnabled));
                if (xmlTableCustomFields != null)
                {
                    var customFields = xmlTableCustomFields
                        .Element("Fields")
                        .Elements("Field")
                        .Where(e => (e.Element("Hidden").Value.ToBoolean() == bShowHidden || !e.Element("Hidden").Value.ToBoolean()) && (e.Element("DeleteCode").Value == "0" || e.Element("DeleteCode").Value == "") && !e.Element("JSName").Value.EndsWith("SignatureData"))
                        .Where(e => (e.Element("Internal") == null || e.Element("Internal").Value == "false") || contentDevelopmentEnabled)
                        .Where(e => (e.Element("IsArchived") == null || e.Element("IsArchived").Value == "false") || contentDevelopmentEnabled)
                        .Where(e => insertFieldsMode != InsertFieldsMode.Bookmarks ? e.Element("Type").Value != BOOKMARK_TYPE : e.Element("Type").Value == BOOKMARK_TYPE)
                        .OrderBy(e => e.Element("Name").Value)
                        .Select(e => CreateAlbeRelFromRecord(leapTable.Id, e, conditions)).ToList();

                    if (customFields != null)
                        listFields.AddRange(customFields);
                }
            }

            // Object fields are expanded only when both a session and a token exist.
            if (sessionContext != null && !string.IsNullOrEmpty(token))
            {
                listFields = AddContentAppFields(listFields, leapTable, token, sessionContext);
            }

            if (!string.IsNullOrEmpty(leapTable.CardId))
            {
                var cardFields = GetCardCustomFields(leapTable.CardId);
                if (cardFields != null)
                    listFields.AddRange(cardFields);
            }

            // The re-sort happens because card, expanded and card custom fields were appended
            // after the earlier per-source sorts.
            if (listFields != null)
                listFields = listFields.OrderBy(e => e.Name).ToList();

            if (leapTable.TableType == "LegalRate")
            {
                // Sample values are keyed by FieldId, and duplicate FieldId entries make
                // ToDictionary throw. A field whose Id has a sample gets it as a one-item
                // SampleData array.
                var fieldSamples = XMLUtil.LoadXMLFile(_leapPathService.LegalRateTableXmlPath(leapTable.Id)).Element("Fields").Elements("Field").ToDictionary(x => x.Element("FieldId").Value, x => x.Element("Value").Value);
                foreach (var field in listFields)
                {
                    if (fieldSamples.ContainsKey(field.Id))
                    {
                        ((LocalAlbeRel)field).SampleData = new JArray() { fieldSamples[field.Id] };
                    }
                }
            }
            return listFields;
        }

        /// <summary>
        /// Returns the text of the first alias under FieldAliases that matches the conditions. This
        /// is empty when there is no FieldAliases element and null when none match; the caller
        /// treats both as no alias.
        /// </summary>
        private string GetFieldAlias(XElement oRecord, FieldAliasConditions conditions)
        {
            var fieldAlias = string.Empty;
            if (oRecord.Elements("FieldAliases").Any())
            {
                fieldAlias = oRecord.Element("FieldAliases").Descendants()
                    .Where(x => FieldAliasMatch(x, conditions))
                    .Select(x => x.Value).FirstOrDefault();
            }
            return fieldAlias;
        }

        /// <summary>
        /// A missing or empty attribute acts as a wildcard. An alias with MatterTypeId "7" and no
        /// State matches any matter whose type id equals "7", whatever its state.
        /// </summary>
        private bool FieldAliasMatch(XElement oFieldAlias, FieldAliasConditions conditions)
        {
            var matterType = oFieldAlias.Attribute("MatterTypeId")?.Value;
            var state = oFieldAlias.Attribute("State")?.Value;
            return (string.IsNullOrEmpty(matterType) || matterType.Equals(conditions.MatterTypeId)) &&
                   (string.IsNullOrEmpty(state) || state.Equals(conditions.State));
        }

        /// <summary>
        /// Missing elements leave properties null, except JsPath, which falls back to empty, and
        /// Hidden, which falls back to false. A matching alias replaces the XML Name.
        /// </summary>
        private LocalAlbeRel CreateAlbeRelFromRecord(string tableId, XElement fieldXML, FieldAliasConditions conditions)
        {
            var fieldAlias = GetFieldAlias(fieldXML, conditions);
            var field = new LocalAlbeRel
            {
                DocName = fieldXML.Element("DocName")?.Value,
                DataType = fieldXML.Element("DataType")?.Value,
                Id = fieldXML.Element("FieldId")?.Value,
                PropertyName = fieldXML.Element("JSName")?.Value,
                JsPath = fieldXML.Element("JSPath")?.Value ?? string.Empty,
                Hidden = fieldXML.Element("Hidden") != null ? fieldXML.Element("Hidden").Value.ToBoolean() : false,
                Name = string.IsNullOrEmpty(fieldAlias) ? fieldXML.Element("Name")?.Value : fieldAlias,
                Type = fieldXML.Element("Type")?.Value,
                SaveTo = fieldXML.Element("SaveTo")?.Value,
                Description = fieldXML.Element("Description")?.Value,
            };
            return field;
        }

        /// <summary>
        /// Region "au" uses table id "2" directly. Otherwise the table list is searched for JsName
        /// "Card", blocking on the async result. Errors are logged and give null.
        /// </summary>
        private string GetCardTableId()
        {
            try
            {
                if (_leapPathService.Region == "au")
                    return "2";

                return _sqliteTableListService.GetTableList().Result.Where(x => x.JsName == "Card")
                    .Select(x => x.TableId).FirstOrDefault();
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }
            return null;
        }

        private List<IAlbeRel> GetCardCustomFields(string cardId)
        {
            var listOfFields = new List<IAlbeRel>();
            var xmlCardFields = XMLUtil.LoadXMLFile(_leapPathService.CardRecordXMLPath(cardId));

            if (xmlCardFields != null)
            {
                // Only fields with a GUID FieldId and a non-empty Name are kept. Their JsPath is
                // left empty.
                var customFields = xmlCardFields.Element("Fields")?
                    .Elements("Field").Where(e =>
                        e.Element("FieldId").Value.IsGUID() &&
                        !string.IsNullOrEmpty(e.Element("Name")?.Value))?.ToList();

                if (customFields != null)
                {
                    foreach (var field in customFields)
                    {
                        LocalAlbeRel f = new LocalAlbeRel();
                        f.DocName = field.Element("DocName")?.Value;
                        f.DataType = field.Element("DataType")?.Value;
                        f.Name = field.Element("Name")?.Value;
                        f.JsPath = "";
                        f.Id = field.Element("FieldId")?.Value;
                        f.PropertyName = field.Element("JSName")?.Value;
                        listOfFields.Add(f);
                    }
                }
            }
            return listOfFields;
        }

        /// <summary>
        /// Builds a new list instead of changing the input. A field whose processing throws is
        /// logged and left out, so it vanishes from the result.
        /// </summary>
        private List<IAlbeRel> AddContentAppFields(List<IAlbeRel> listOfFields, ILeapTable leapTable, string token, IContext sessionContext)
        {
            var listOfFieldsUpdated = new List<IAlbeRel>();
            foreach (var field in listOfFields)
            {
                try
                {
                    // Only object-typed LocalAlbeRel entries are expanded from live content
                    // values. Every other field passes through unchanged.
                    if (((field is LocalAlbeRel)) && field.DataType == OBJECT_DATA_TYPE)
                    {                        
                        string jsPath = GetJsPath(leapTable, (LocalAlbeRel)field, token);
                        if (string.IsNullOrEmpty(jsPath))
                        {
                            // When no JS path can be resolved for an object field, that field is
                            // skipped and the later fields are still processed.
                            continue;
                        }
                        // The value comes from the resolved path, the session and the field's
                        // UseDefaultPersonInstance flag.
                        string jsValue = GetJsValue(jsPath, sessionContext, field.UseDefaultPersonInstance, token);
                        if (string.IsNullOrEmpty(jsValue))
                        {
                            continue;
                        }
                        // Only a JSON object expands. An array or other JSON fails to parse as an
                        // object, is logged and the field is skipped.
                        var jObject = TryParseJObject(jsValue);
                        if (jObject == null)
                        {
                            continue;
                        }
                        List<IAlbeRel> objectFields = new List<IAlbeRel>();
                        // The expanded fields replace the original object field. It is not added
                        // itself.
                        GetObjectFieldPathFromJson(jObject, ref objectFields, jsPath, field);
                        listOfFieldsUpdated.AddRange(objectFields);
                    }
                    else
                    {
                        listOfFieldsUpdated.Add(field);
                    }
                }
                catch (Exception e)
                {
                    _logger.AddMethodName("AddContentAppFields").ForContext("Field", field, true).Error(e);                    
                }
            }
            return listOfFieldsUpdated;
        }

        private JObject TryParseJObject(string json)
        {
            JObject jObject = null;
            try
            {
                jObject = JObject.Parse(json);
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return jObject;
        }

        /// <summary>
        /// Recurses through every child token. Each token that is neither an array nor an object
        /// adds a field whose path is parentPath, a dot, and the path of the token's parent.
        /// </summary>
        private void GetObjectFieldPathFromJson(JToken jToken, ref List<IAlbeRel> contentAppFields, string parentPath, IAlbeRel parentField)
        {
            try
            {
                if (jToken.Type != JTokenType.Array && jToken.Type != JTokenType.Object)
                {
                    // For jsPath "matter.client" and the value "X" at {"address":{"city":"X"}},
                    // the parent property path is "address.city", giving
                    // "matter.client.address.city". Values inside an array take the array's path.
                    string path = parentPath + "." + jToken.Parent.Path;
                    contentAppFields.Add(CreateContentAppField(path, parentField));
                }
                foreach (JToken nextValue in jToken.Children())
                {
                    GetObjectFieldPathFromJson(nextValue, ref contentAppFields, parentPath, parentField);
                }
            }
            catch (Exception e)
            {
                // Failures are wrapped and rethrown, so AddContentAppFields drops the whole parent
                // field.
                throw new ApplicationException(e.Message, e);
            }
        }

        /// <summary>
        /// Id, DocName and JsPath are all the full path. Only Hidden is inherited from the parent
        /// field.
        /// </summary>
        private IAlbeRel CreateContentAppField(string path, IAlbeRel parentField)
        {
            var field = new LocalAlbeRel
            {
                Id = path,
                Hidden = parentField.Hidden,
                DataType = OBJECT_DATA_TYPE,
                DocName = path,
                Name = GetDisplayName(path),
                JsPath = path
            };
            return field;
        }

        private string GetDisplayName(string path)
        {
            try
            {
                // Drops everything up to the first dot: "matter.client.address.city" becomes
                // "client.address.city". With no dot IndexOf gives -1, so the whole path is
                // returned.
                return path.Substring(path.IndexOf(".", StringComparison.Ordinal) + 1);
            }
            catch
            {
                return path;
            }
        }

        private string GetJsPath(ILeapTable leapTable, LocalAlbeRel field, string token)
        {
            string jsPath = null;
            try
            {
                // FileOrder must parse as an integer, or the exception is wrapped like any other.
                // The call blocks on a Task.Run result.
                jsPath = Task.Run(async () => await CalcSharedService.GetJSPath(leapTable, field, int.Parse(leapTable.FileOrder), token, true, false)).Result;
            }
            catch (Exception e)
            {
                throw new ApplicationException(e.Message, e);
            }
            return jsPath;
        }

        private string GetJsValue(string path, IContext sessionContext, bool usePersonInstance, string token)
        {
            var jsonValue = string.Empty;
            try
            {
                // Blocks on the async result, and errors are wrapped for AddContentAppFields to
                // log.
                jsonValue = CalcSharedService.GetJSValue(path, sessionContext, usePersonInstance, token, false, null).Result;
            }
            catch (Exception e)
            {
                throw new ApplicationException(e.Message, e);
            }
            return jsonValue;
        }
    }
}
