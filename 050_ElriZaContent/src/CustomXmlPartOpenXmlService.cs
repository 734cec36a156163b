/*
 * Reads and writes the custom XML parts, settings and web-extension parts of Word documents
 * through the Open XML SDK. Custom parts are located by the namespace URI of their root element,
 * which GetCustomPart and GetCustomXmlPart both test by opening each part's stream. Reading then
 * goes through GetElementValue_OpenXml, and writing goes through AddCustomXml. Field updating
 * takes JSON paths from the document via IOpenXmlUpdateService, resolves them against the matter
 * JSON with GetValues, and hands the values back to the same service together with one shared
 * CustomXmlPartData. AddWebExtensions registers a web extension with a fixed Id and a docked
 * taskpane that points to it, and skips work that is already present.
 */
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.CustomXmlDataProperties;
using DocumentFormat.OpenXml.Office2013.WebExtension;
using DocumentFormat.OpenXml.Office2013.WebExtentionPane;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ElriZa.Content.OpenXmlUpdate;
using ElriZa.Content.Repository;
using ElriZa.Utilities;
using OpenXmlUpdate;
using System;
using System.IO;
using System.Text;
using System.Xml.Linq;

using System.Xml;
using WordProcessingDocumentDataStore = ElriZa.Content.Repository.WordProcessingDocumentDataStore;

namespace ElriZa.Content
{
    public class CustomXmlPartOpenXmlService : ICustomXmlPartOpenXmlService
    {
        /// <summary>
        /// Child element and JSON property names used in field data; ID_NODE is also the key read
        /// from content-control tags in GetFieldListFromOoxml.
        /// </summary>
        private const string MAPPING_NODE = "Mapping";
        private const string ID_NODE = "Id";
        private const string TYPE_NODE = "Type";
        private const string TABLE_ID_NODE = "TableId";
        private const string FIELD_ID_NODE = "FieldId";
        private const string FILE_ORDER_NODE = "FileOrder";
        public const string RAW_VALUE_NODE = "RawValue";
        public const string VALUE_NODE = "Value";
        private const string FORMAT_NODE = "Format";

        /// <summary>
        /// The namespace URIs below identify custom XML parts by their root element. The root
        /// XPaths use the prefix ns0, so whatever evaluates them must bind ns0 to the matching
        /// namespace.
        /// </summary>
        private const string LEAP_WORD_CUSTOMXMLPART = "http://LEAPWordCustomPart.com";
        private const string LEAPWORDCUSTOMPART_ROOT_XPATH =  "/ns0:LEAPWordCustomPart[1]";
        private const string LEAPWORDTABLEFIELDS_ROOT_XPATH = "/ns0:LEAPWordTableFields[1]";
        private const string ALBERELS_ROOT_XPATH          = "/ns0:AlbeRels[1]";
        private const string NEW_FIELDS_DOCUMENT = "LEAPIsUsingNewFields";
        public const string LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART = "http://TalveRexumentFields.com";
        public const string LEAP_WORD_TABLE_FIELD_CUSTOMXMLPART = "http://LEAPWordTableFields.com";
        private const string LEAP_SIGNATURES_CUSTOMXMLPART = "http://LEAPSignatures.com";

        public const string ALBEREL = "AlbeRel";
        public const string LEAPTABLEFIELD = "LEAPTableField";
        private const string TEMPLATEDATA_WORD_CUSTOMXMLPART = "http://LeapTemplateData.com";


        /// <summary>
        /// Builds per-item element names by joining the prefix and the id with a hyphen, e.g. id
        /// "12" gives "AlbeRel-12".
        /// </summary>
        public static string AlbeRelElementName(string id) => String.Concat(ALBEREL, "-", id);
        public static string LeapTableElementName(string id) => String.Concat(LEAPTABLEFIELD, "-", id);

        /// <summary>
        /// Finds which of two field namespaces a serialized part mentions, using a plain substring
        /// search, and returns a two-item array: that namespace and its root XPath. The table-field
        /// namespace is tested first, so text containing both namespaces resolves to table fields.
        /// Text containing neither gives two empty strings.
        /// </summary>
        private static String[] XmlDetails(string xmlDocument)
        {
            var namespaces = new[] { LEAP_WORD_TABLE_FIELD_CUSTOMXMLPART, LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART };
            var xmlNamespace = namespaces.FirstOrDefault(xmlDocument.Contains);

            var rootXPath = string.Empty;
            switch (xmlNamespace)
            {
                case LEAP_WORD_TABLE_FIELD_CUSTOMXMLPART:
                    rootXPath = LEAPWORDTABLEFIELDS_ROOT_XPATH;
                    break;
                case LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART:
                    rootXPath = ALBERELS_ROOT_XPATH;
                    break;
            }

            return new[] { !string.IsNullOrEmpty(xmlNamespace) ? xmlNamespace : string.Empty, rootXPath };
        }

        /// <summary>
        /// Resolves a JSONPath against the matter JSON. No match yields null because
        /// errorWhenNoMatch is false. A malformed path, or one matching several tokens, makes
        /// SelectToken throw, and that is also turned into null.
        /// </summary>
        public JToken GetTokenFromMatterJson(JObject matterJson, string jsPath)
        {
            try
            {
                return matterJson.SelectToken(jsPath, false);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Turns each vertical tab into Environment.NewLine, so a value whose lines are joined by a
        /// vertical tab comes back with the platform line break between them.
        /// </summary>
        private string CleanUpValue(string value)
        {
            var newVal = value.Replace("\v", Environment.NewLine); // vertical tab
            return newVal;
        }

        /// <summary>
        /// Returns the root of the first custom XML part whose root element namespace equals
        /// namespaceUri, parsed with whitespace kept, or null when no part matches. The reader only
        /// peeks at the root to compare namespaces; the matching part is then read again in full
        /// from a fresh stream.
        /// </summary>
        public XElement GetCustomPart(WordprocessingDocument oDocument, string namespaceUri)
        {
            XElement oCustomPart = null;

            foreach (var part in oDocument.MainDocumentPart.CustomXmlParts)
            {
                using (var reader = new XmlTextReader(part.GetStream(FileMode.Open, FileAccess.Read)))
                {
                    reader.MoveToContent();
                    // String.Equals is an ordinal, case-sensitive comparison of the whole URI.
                    if (reader.NamespaceURI.Equals(namespaceUri))
                    {
                        using (var sr = new StreamReader(part.GetStream()))
                        {
                            oCustomPart = XElement.Parse(sr.ReadToEnd(), LoadOptions.PreserveWhitespace);
                            return oCustomPart;
                        }
                    }
                }
            }
            return oCustomPart;
        }

        /// <summary>
        /// Prepends an updateFieldsOnOpen element set to true to the document settings and saves
        /// them; First throws when the document has no settings part.
        /// </summary>
        private void AddSettings_UpdateFieldsOnOpen(WordprocessingDocument document)
        {
            var documentSettingsPart = document.MainDocumentPart.GetPartsOfType<DocumentSettingsPart>().First();
            var updateFieldsOnOpen = new UpdateFieldsOnOpen() { Val = new OnOffValue(true) };
            documentSettingsPart.Settings.PrependChild(updateFieldsOnOpen);
            documentSettingsPart.Settings.Save();
        }

        /// <summary>
        /// Maps each JSONPath to the text of its token, or to an empty string when the path
        /// resolves to nothing. Scalar tokens give their plain value, while objects and arrays give
        /// their JSON text. A path listed twice keeps its first entry.
        /// </summary>
        private Dictionary<string, string> GetValues(List<string> jsPaths, JObject matterJson)
        {
            var values = new Dictionary<string, string>();
            foreach (var jsPath in jsPaths)
            {
                var token = GetTokenFromMatterJson(matterJson, jsPath);
                var value = string.Empty;
                if (token != null)
                {
                    value = token.ToString();
                }

                if (!values.ContainsKey(jsPath)) values.Add(jsPath, value);
            }
            return values;
        }

        /// <summary>
        /// Returns the text of a direct child element of a custom part, found by local name, or an
        /// empty string when the part or the element is missing. A null or empty namespace falls
        /// back to LEAP_WORD_CUSTOMXMLPART.
        /// </summary>
        public string ReadElementValue(WordprocessingDocument document, string elementName, string xmlNameSpace = null)
        {
            if (string.IsNullOrEmpty(xmlNameSpace))
            {
                xmlNameSpace = LEAP_WORD_CUSTOMXMLPART;
            }
            var customPart = GetCustomPart(document, xmlNameSpace);
            var value = GetElementValue_OpenXml(customPart, elementName);
            return value;
        }

        /// <summary>
        /// Treats the flag stored under NEW_FIELDS_DOCUMENT as true only when it reads "true" in
        /// any letter case; a missing value, blank text or any other text counts as false.
        /// </summary>
        public bool IsUsingNewFields(WordprocessingDocument document)
        {
            var wordProcessingDocumentDataStore = new WordProcessingDocumentDataStore(document);
            var usingNewFields = wordProcessingDocumentDataStore.ReadElementValue(XmlConverterFactory.LeapWordCustomPartConfig, NEW_FIELDS_DOCUMENT);

            if (!string.IsNullOrWhiteSpace(usingNewFields)) return usingNewFields.ToLower() == "true";

            return false;
        }

        /// <summary>
        /// Runs synchronously; exceptions propagate to the caller.
        /// </summary>
        public void UpdateDocumentFieldsCustomPart_OpenXml(WordprocessingDocument document, string matterJson, IOpenXmlUpdateService openXmlUpdateService, bool excludeApiTables)
        {
            // This one instance is handed to both service calls below, tying the write to the path
            // lookup that came before it.
            var customXmlDto = new CustomXmlPartData();
            var jsPaths = openXmlUpdateService.GetJSPathsFromDocument(document, customXmlDto);

            // The matter JSON must have an object at its top level; JObject.FromObject throws when
            // the text holds an array or a scalar.
            var oMatterJSON = JObject.FromObject(JsonConvert.DeserializeObject(matterJson));
            var jsValues = GetValues(jsPaths, oMatterJSON);

            openXmlUpdateService.WriteJSValuesToDocument(document, jsValues, customXmlDto, excludeApiTables);
            // Saves the main document part after the service has written the values.
            document.MainDocumentPart.Document.Save();
        }

        /// <summary>
        /// Searches only direct children of the part and matches them by local name, so the
        /// namespace is ignored. Characters not allowed in XML are stripped from the text. Any
        /// exception leaves the result as an empty string.
        /// </summary>
        private string GetElementValue_OpenXml(XElement part, string sElementName)
        {
            var value = string.Empty;
            try
            {
                XElement element;
                if (part != null)
                {
                    element = part.Elements().FirstOrDefault(e => e.Name.LocalName == sElementName);
                    if (element != null)
                    {
                        value = element.Value;
                        value = !string.IsNullOrEmpty(value) ? new string(value.Where(XmlConvert.IsXmlChar).ToArray()) : "";
                    }
                }
            }
            catch (Exception)
            {
                // ignored
            }
            return value;
        }

        /// <summary>
        /// Removes every mailMerge element, at any depth, from a document's settings, which
        /// detaches its mail-merge data source. The file is opened for editing and saved in place.
        /// An empty file is left alone, and any failure, such as a missing or unreadable file, is
        /// swallowed.
        /// </summary>
        public void RemoveDatasourceUsingOpenXml(string documentPath)
        {
            try
            {
                var documentSettingsFileInfo = new FileInfo(documentPath);
                var XMLNS = XNamespace.Get("http://schemas.openxmlformats.org/wordprocessingml/2006/main");
                //Check whether the file is present
                if (documentSettingsFileInfo.Exists && documentSettingsFileInfo.Length == 0)
                {
                    return;
                }
                using (WordprocessingDocument wdDoc = WordprocessingDocument.Open(documentPath, true))
                {
                    var contentPart = wdDoc.MainDocumentPart.GetPartsOfType<DocumentSettingsPart>().FirstOrDefault();
                    if(contentPart != null)
                    {
                        // The settings XML is edited as an XElement copy and then written back as
                        // inner XML, so the root settings element itself is kept.
                        var xDoc = XElement.Parse(contentPart.RootElement.OuterXml);
                        if (xDoc != null)
                        {
                            // The matches are collected into a list before removal, because
                            // removing elements while enumerating Descendants would change the
                            // sequence being walked.
                            var mailMergeElements = xDoc.Descendants().Where(element => element.Name == XMLNS + "mailMerge").ToList();
                            foreach (var mailMerge in mailMergeElements)
                            {
                                mailMerge.Remove();
                            }
                            contentPart.RootElement.InnerXml = string.Concat(xDoc.Nodes().Select(n => n.ToString(SaveOptions.DisableFormatting)));
                            contentPart.RootElement.Save();
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Answers through WordProcessingDocumentDataStore, using the namespace of
        /// XmlConverterFactory.LeapAsksConfig.
        /// </summary>
        public bool HasLeapAsks(WordprocessingDocument document)
        {
            var wordProcessingDocumentDataStore = new WordProcessingDocumentDataStore(document);
            return wordProcessingDocumentDataStore.HasElements(XmlConverterFactory.LeapAsksConfig.XmlNameSpace);
        }

        /// <summary>
        /// Returns the template-data part serialized as XML text, or an empty string when the
        /// document has none.
        /// </summary>
        public string GetTemplateDataXml(WordprocessingDocument document)
        {
            var xmlpart = GetCustomPart(document, TEMPLATEDATA_WORD_CUSTOMXMLPART);
            if (xmlpart != null) return xmlpart.ToString();

            return string.Empty;
        }

        /// <summary>
        /// Creates or replaces the custom XML part whose root namespace is xmlNamespace. An
        /// existing part keeps its identity and any properties it already has; only its content is
        /// replaced. A part without a data store item gets one with a fresh braced GUID as item id
        /// and a schema reference to xmlNamespace.
        /// </summary>
        public void AddCustomXml(WordprocessingDocument doc, string customXml, string xmlNamespace)
        {
            CustomXmlPart xmlPart = GetCustomXmlPart(doc, xmlNamespace);

            var isNew = xmlPart == null;
            if (isNew)
            {
                xmlPart = doc.MainDocumentPart.AddCustomXmlPart(CustomXmlPartType.CustomXml);
            }

            using (var ms = new MemoryStream(Encoding.UTF8.GetBytes(customXml)))
            {
                // FeedData replaces the part's whole content with the UTF-8 bytes of customXml.
                xmlPart.FeedData(ms);

                var CustomXmlPropertiesPart = xmlPart.CustomXmlPropertiesPart;
                if (CustomXmlPropertiesPart == null)
                {
                    xmlPart.AddNewPart<DocumentFormat.OpenXml.Packaging.CustomXmlPropertiesPart>();
                }
                CustomXmlPropertiesPart = xmlPart.CustomXmlPropertiesPart;

                // Schema references are added only here, when the data store item is first
                // created; an existing item keeps whatever references it already has.
                if (CustomXmlPropertiesPart.DataStoreItem == null)
                {
                   CustomXmlPropertiesPart.DataStoreItem = new DataStoreItem {
                        ItemId = System.Guid.NewGuid().ToString("B")
                    };

                    if (CustomXmlPropertiesPart.DataStoreItem.SchemaReferences == null)
                    {
                        CustomXmlPropertiesPart.DataStoreItem.SchemaReferences = new SchemaReferences();
                        CustomXmlPropertiesPart.DataStoreItem.SchemaReferences.Append(
                            new SchemaReference() { Uri = xmlNamespace });
                    }
                }
            }
        }

        /// <summary>
        /// Finds the first custom XML part whose root element namespace equals xmlNamespace,
        /// matching the same way as GetCustomPart, but returns the part itself so it can be
        /// rewritten.
        /// </summary>
        private CustomXmlPart GetCustomXmlPart(WordprocessingDocument doc, string xmlNamespace)
        {
            foreach (var part in doc.MainDocumentPart.CustomXmlParts)
            {
                using (var reader = new XmlTextReader(part.GetStream(FileMode.Open, FileAccess.Read)))
                {
                    reader.MoveToContent();
                    if (reader.NamespaceURI.Equals(xmlNamespace))
                        return part;
                }
            }
            return null;
        }

        /// <summary>
        /// Collects, in document order, the Id property of the JSON held in each content control's
        /// first tag, reading from a flat OPC package string. Untagged controls, blank tags, and
        /// tags that are not JSON objects or lack an exact "Id" key are skipped. Duplicates are
        /// kept; for example, a tag {"Id":"Client.Name"} adds Client.Name.
        /// </summary>
        public List<string> GetFieldListFromOoxml(string ooxml)
        {
            var fieldNameList = new List<string>();
            using (var package = WordprocessingDocument.FromFlatOpcString(ooxml))
            {
                var sdtList = package.MainDocumentPart.Document.Descendants<SdtElement>();
                foreach (var sdt in sdtList)
                {
                    var tagList = sdt.SdtProperties.Elements<Tag>();
                    if (tagList.Count() <= 0) continue;
                    var tagContent = (string)tagList.First().Val;
                    if (string.IsNullOrWhiteSpace(tagContent)) continue;
                    try
                    {
                        var tagData = JObject.Parse(tagContent);
                        JToken idToken;
                        if (tagData.TryGetValue(ID_NODE, out idToken))
                        {
                            fieldNameList.Add(idToken.ToString());
                        }
                    }
                    catch (Exception)
                    {
                        // ignored
                    }
                }
            }
            return fieldNameList;
        }

        /// <summary>
        /// Adds the extension with the given store and store type, plus a right-docked taskpane for
        /// it. When a part already carries the fixed Id, the method returns at once without
        /// checking its taskpane. Otherwise a part is filled in, and a taskpane referencing it is
        /// added unless one already points to it.
        /// </summary>
        public void AddWebExtensions(WordprocessingDocument document, string appReferenceId, string store = "developer", string storeType = "Registry")
        {
            // An existing part holding this add-in is reused; otherwise a new part is added.
            var webExtensionPart = document.WebExTaskpanesPart?.GetPartsOfType<WebExtensionPart>()
                .FirstOrDefault(p => p.WebExtension?.Id == "7814b6f7-c7a5-4ca1-8479-5820756264e4") ?? GetWebExtensionPart(document);

            // Add WebExtesion to WebExtensionPart, if not already created
            if (webExtensionPart.WebExtension != null && webExtensionPart.WebExtension.Id == "7814b6f7-c7a5-4ca1-8479-5820756264e4") return;

            // The extension content is appended in this order: store reference, reference list, a
            // property bag that shows the taskpane automatically with the document, an empty
            // binding list, and a snapshot.
            webExtensionPart.WebExtension = new WebExtension
            {
                Id = "7814b6f7-c7a5-4ca1-8479-5820756264e4",
            };
            webExtensionPart.WebExtension.AddNamespaceDeclaration("we", "http://schemas.microsoft.com/office/webextensions/webextension/2010/11");

            var webExtensionStoreReference = GetWebExtensionStoreReference(appReferenceId, store, storeType);
            var webExtensionReferenceList = GetWebExtensionReferenceList(appReferenceId, storeType);
            var webExtensionProperty = GetWebExtensionProperty("Office.AutoShowTaskpaneWithDocument", "true");
            var webExtensionPropertyBag = new WebExtensionPropertyBag();
            webExtensionPropertyBag.Append(webExtensionProperty);
            var webExtensionBindingList = new WebExtensionBindingList();
            var snapshot = new Snapshot();
            snapshot.AddNamespaceDeclaration("r", "http://schemas.openxmlformats.org/officeDocument/2006/relationships");

            webExtensionPart.WebExtension?.Append(webExtensionStoreReference);
            webExtensionPart.WebExtension?.Append(webExtensionReferenceList);
            webExtensionPart.WebExtension?.Append(webExtensionPropertyBag);
            webExtensionPart.WebExtension?.Append(webExtensionBindingList);
            webExtensionPart.WebExtension?.Append(snapshot);

            // WebExTaskpanes part
            if (document.WebExTaskpanesPart == null)
            {
                document.AddWebExTaskpanesPart();
            }
            // A taskpanes part may exist without a root element, so the root is created here
            // before any taskpane is appended.
            if (document.WebExTaskpanesPart.Taskpanes == null)
            {
                var taskpanes = new Taskpanes();
                taskpanes.AddNamespaceDeclaration("wetp", "http://schemas.microsoft.com/office/webextensions/taskpanes/2010/11");
                document.WebExTaskpanesPart.Taskpanes = taskpanes;
            }
            // Compares relationship targets rather than ids, so a taskpane already pointing at
            // this part is not added a second time.
            var existingTaskPane = document.WebExTaskpanesPart.Taskpanes.Elements<WebExtensionTaskpane>()
                .Any(tp => tp.WebExtensionPartReference?.Id != null && document.WebExTaskpanesPart.GetPartById(tp.WebExtensionPartReference.Id) == webExtensionPart);

            if (!existingTaskPane)
            {
                var webExtensionTaskpane = GetWebExtensionTaskpane();
                // The relationship id comes from the taskpanes part; this works because the
                // extension part, whether found or newly added, is a child of that part.
                var id = document.WebExTaskpanesPart.GetIdOfPart(webExtensionPart);
                var webExtensionReference = new WebExtensionPartReference { Id = id };
                webExtensionReference.AddNamespaceDeclaration("r", "http://schemas.openxmlformats.org/officeDocument/2006/relationships");
                webExtensionTaskpane.Append(webExtensionReference);

                document.WebExTaskpanesPart.Taskpanes.Append(webExtensionTaskpane);
            }
        }

        /// <summary>
        /// Adds a new, empty WebExtensionPart under the taskpanes part, creating the taskpanes part
        /// first when the document has none.
        /// </summary>
        private WebExtensionPart GetWebExtensionPart(WordprocessingDocument document)
        {
            if (document.WebExTaskpanesPart != null)
            {
                return document.WebExTaskpanesPart.AddNewPart<WebExtensionPart>();
            }

            var taskpanesPart = document.AddWebExTaskpanesPart();
            return taskpanesPart.AddNewPart<WebExtensionPart>();
        }

        /// <summary>
        /// A visible taskpane docked on the right, 400 wide, in row 0.
        /// </summary>
        private WebExtensionTaskpane GetWebExtensionTaskpane()
        {
            return new WebExtensionTaskpane()
            {
                DockState = "right",
                Visibility = true,
                Width = 400d,
                Row = 0
            };
        }

        /// <summary>
        /// Builds a reference list holding one store reference, whose store is appReferenceId
        /// itself and whose version is empty.
        /// </summary>
        private WebExtensionReferenceList GetWebExtensionReferenceList(string appReferenceId, string storeType)
        {
            var webExtensionReferenceList = new WebExtensionReferenceList();
            var webExtensionStoreReference = new WebExtensionStoreReference
            {
                Id = appReferenceId,
                Version = string.Empty,
                Store = appReferenceId,
                StoreType = storeType
            };

            webExtensionReferenceList.Append(webExtensionStoreReference);

            return webExtensionReferenceList;
        }

        /// <summary>
        /// The extension's main store reference, with an empty version.
        /// </summary>
        private WebExtensionStoreReference GetWebExtensionStoreReference(string appReferenceId, string store, string storeType)
        {
            return new WebExtensionStoreReference
            {
                Id = appReferenceId,
                Version = string.Empty,
                Store = store,
                StoreType = storeType
            };
        }

        /// <summary>
        /// A name and value pair placed in the extension's property bag.
        /// </summary>
        private WebExtensionProperty GetWebExtensionProperty(string name, string value)
        {
            return new WebExtensionProperty
            {
                Name = name,
                Value = value
            };
        }
    }
}
