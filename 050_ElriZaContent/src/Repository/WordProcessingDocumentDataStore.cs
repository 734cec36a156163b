/*
 * Stores and edits XML data in the custom XML parts of an open Word package, finding each part by
 * the namespace URI of its root element. Reads parse a detached copy of a part's content. Edits
 * load the part, change the XElement tree and write it back through Save, which reuses a part with
 * that namespace or adds a new one. Several edit methods delete the old part before calling Save,
 * so their data lands in a newly added part with a freshly generated data store ItemId.
 * CombineCustomXml and direct Save calls instead feed new content into the existing part and keep
 * its properties. Finding an element by id is left to DataStoreHelper, driven by the XmlConfig
 * passed in.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.CustomXmlDataProperties;
using DocumentFormat.OpenXml.Packaging;
using ElriZa.Content.Models;
using ElriZa.Utilities.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace ElriZa.Content.Repository
{
    public class WordProcessingDocumentDataStore : IDataStore
    {
        /// <summary>
        /// The open package. Every read and write goes through its main document part's custom XML
        /// parts, so it has to stay open for as long as this store is used.
        /// </summary>
        WordprocessingDocument _document;

        public WordProcessingDocumentDataStore(WordprocessingDocument document)
        {
            _document = document;
        }

        /// <summary>
        /// Returns false in two cases: when no part has this root namespace, and when the matching
        /// part's root has no child elements.
        /// </summary>
        public bool HasElements(string xmlNamespace)
        {
            var root = Get(xmlNamespace);
            if (root != null)
                return root.HasElements;

            return false;
        }

        public string ReadElementValue(XmlConfig config, string elementName)
        {
            var root = Get(config.XmlNameSpace);

            if (root != null)
            {
                // Child entries are looked up in the part's namespace only when the config says
                // entities carry it; otherwise the name is matched with no namespace.
                XNamespace ns = config.EntityHasNamespace ? (XNamespace)config.XmlNameSpace : (XNamespace)string.Empty;
                var element = root.Element(ns + elementName);

                if (element != null)
                {
                    return element.Value;
                }
            }

            // A missing part, a missing element and an element with empty text all give the same
            // empty string.
            return string.Empty;
        }

        /// <summary>
        /// Builds a map from root namespace URI to raw part text, for the parts whose namespace is
        /// listed in customParts. Parts with other namespaces are skipped, and when several parts
        /// share a namespace only the first one found is kept. With base64Encode the text goes
        /// through the Base64Encode extension before it is stored.
        /// </summary>
        public Dictionary<string, string> GetCustomXmls(ICollection<string> customParts, bool base64Encode = false)
        {
            var customXmls = new Dictionary<string, string>();
            foreach (var customPart in _document.MainDocumentPart.CustomXmlParts)
            {
                using (Stream stream = customPart.GetStream(FileMode.Open, FileAccess.Read))
                {
                    using (XmlTextReader reader = new XmlTextReader(stream))
                    {
                        // Reads only as far as the root element to learn its namespace; a root
                        // with no namespace gives an empty string.
                        reader.MoveToContent();
                        var ns = reader.NamespaceURI.ToString();
                        if (customParts.Contains(ns))
                        {
                            if (!customXmls.ContainsKey(ns))
                            {
                                using (StreamReader sr = new StreamReader(stream))
                                {
                                    // The XmlTextReader has already pulled bytes from the stream
                                    // into its own buffer. The position is moved back to the start
                                    // before the StreamReader reads, otherwise the returned text
                                    // would be missing its beginning.
                                    stream.Position = 0;
                                    var customPartStr = base64Encode ? sr.ReadToEnd().Base64Encode() : sr.ReadToEnd();
                                    customXmls.Add(ns, customPartStr);
                                }
                            }
                        }
                    }
                }
            }

            return customXmls;
        }

        /// <summary>
        /// Returns a parsed copy of the first part whose root element is in xmlNamespace, or null
        /// when none matches. The copy is detached from the package, so changes to it are kept only
        /// if the caller passes it to Save, as CombineCustomXml does.
        /// </summary>
        public XElement Get(string xmlNamespace)
        {
            foreach (var customPart in _document.MainDocumentPart.CustomXmlParts)
            {

                using (Stream stream = customPart.GetStream(FileMode.Open, FileAccess.Read))
                {
                    using (XmlTextReader reader = new XmlTextReader(stream))
                    {
                        reader.MoveToContent();
                        if (reader.NamespaceURI.ToString().Equals(xmlNamespace))
                        {
                            using (StreamReader sr = new StreamReader(stream))
                            {
                                stream.Position = 0;
                                // PreserveWhitespace keeps the stored indentation and text
                                // spacing, so saving the tree back does not reformat it.
                                return XElement.Parse(sr.ReadToEnd(), LoadOptions.PreserveWhitespace);
                            }
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Reads the whole part as text. Every caller parses the result, so the part must hold a
        /// single well-formed root element.
        /// </summary>
        private string GetCustomPartContent(CustomXmlPart part)
        {
            using (StreamReader streamReader = new StreamReader(part.GetStream()))
            {
                return streamReader.ReadToEnd();
            }
        }

        /// <summary>
        /// Replaces the entry whose id matches, or inserts xml as a new child when none does.
        /// position counts existing children from zero: with five children, position 2 puts the new
        /// entry before the third one, so it becomes index 2. A position at or past the end, such
        /// as 10 with three children, or any negative value appends it.
        /// </summary>
        public void AddOrUpdate(XmlConfig config, string id, string xml, int position = -1)
        {
            // A missing part is created here holding an empty root element, so the parse below
            // always has a root to edit.
            var customPart = GetOrCreateCustomXmlPart(config);
            if (customPart != null)
            {
                XElement current = XElement.Parse(GetCustomPartContent(customPart), LoadOptions.PreserveWhitespace);
                XElement newAnswer = XElement.Parse(xml, LoadOptions.PreserveWhitespace);
                var answerElement = DataStoreHelper.FindElementById(config, current, id);

                if (answerElement != null)
                {
                    // The match is replaced where it stands, so an updated entry keeps its place
                    // among its siblings.
                    answerElement.ReplaceWith(newAnswer);
                }
                else
                {
                    if (position > -1)
                    {
                        XElement atPosition = current.Elements().ElementAtOrDefault(position);
                        if (atPosition != null)
                            atPosition.AddBeforeSelf(newAnswer);
                        else
                            current.Add(newAnswer);
                    }
                    else
                    {
                        current.Add(newAnswer);
                    }
                }

                // With the old part deleted, Save finds no part with this namespace and adds a new
                // one, which gets a new properties part and a newly generated ItemId.
                _document.MainDocumentPart.DeletePart(customPart);
                Save(config, current.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
        }

        /// <summary>
        /// Appends xml as the last child without any id lookup, so an entry whose id is already
        /// stored ends up in the part twice.
        /// </summary>
        public void Add(XmlConfig config, string xml)
        {
            var customPart = GetOrCreateCustomXmlPart(config);
            if (customPart != null)
            {
                XElement current = XElement.Parse(GetCustomPartContent(customPart), LoadOptions.PreserveWhitespace);
                XElement newAnswer = XElement.Parse(xml, LoadOptions.PreserveWhitespace);

                // add new answer
                current.Add(newAnswer);

                _document.MainDocumentPart.DeletePart(customPart);
                Save(config, current.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
        }

        /// <summary>
        /// Merges the children of xml into the stored part by element name, not by id: each
        /// top-level child replaces the first stored child with the same name, or is appended if
        /// there is none. For stored &lt;R&gt;&lt;A&gt;1&lt;/A&gt;&lt;B&gt;2&lt;/B&gt;&lt;/R&gt;
        /// and new &lt;R&gt;&lt;B&gt;3&lt;/B&gt;&lt;C&gt;4&lt;/C&gt;&lt;/R&gt;, the result is
        /// &lt;R&gt;&lt;A&gt;1&lt;/A&gt;&lt;B&gt;3&lt;/B&gt;&lt;C&gt;4&lt;/C&gt;&lt;/R&gt;. The new
        /// root's own name and attributes are not copied.
        /// </summary>
        public void CreateOrUpdate(XmlConfig config, string xml)
        {
            XElement newXml = XElement.Parse(xml, LoadOptions.PreserveWhitespace);

            // See if we have a custom part that already exists. If so, replace it
            var currentXmlPart = GetOrCreateCustomXmlPart(config);

            if (currentXmlPart != null)
            {
                XElement current = XElement.Parse(GetCustomPartContent(currentXmlPart), LoadOptions.PreserveWhitespace);
                foreach (var element in newXml.Elements())
                {
                    var existingElement = current.Elements(element.Name).FirstOrDefault();
                    if (existingElement != null)
                    {
                        // Each element still belongs to newXml, so ReplaceWith and Add insert
                        // copies and the loop over newXml.Elements() is not disturbed.
                        existingElement.ReplaceWith(element);
                    }
                    else
                    {
                        current.Add(element);
                    }

                }
                _document.MainDocumentPart.DeletePart(currentXmlPart);
                Save(config, current.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
            else
            {
                Save(config, newXml.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
        }

        /// <summary>
        /// Merges entries from precCustomXml into the stored part, keeping the stored entry when
        /// ids clash: an incoming element is added only when no stored element has its id. When the
        /// part is missing or has no child elements, precCustomXml is saved whole instead. A null
        /// precCustomXml leaves the document untouched.
        /// </summary>
        public void CombineCustomXml(XmlConfig config, XElement precCustomXml)
        {
            if (precCustomXml != null)
            {
                var storedCustomXml = this.Get(config.XmlNameSpace);
                if (storedCustomXml == null || storedCustomXml.Elements().Count() == 0)
                {
                    // no custom xml existing in word,save it as custom xml.
                    Save(config, precCustomXml.ToString(SaveOptions.OmitDuplicateNamespaces));
                }
                else
                {
                    // combine xml- only add the custom xml does not exist in word in case it was added or updated in preceditor
                    foreach (var element in precCustomXml.Elements())
                    {
                        // Getting the id and finding a match both follow the same config, so
                        // incoming and stored entries must use the same id layout.
                        var id = DataStoreHelper.GetElementId(config, element);
                        if (DataStoreHelper.FindElementById(config, storedCustomXml, id) == null)
                        {
                            storedCustomXml.Add(element);
                        }
                    }

                    // No part is deleted on this path, so Save feeds the merged text into the
                    // existing part and its ItemId stays the same.
                    Save(config, storedCustomXml.ToString(SaveOptions.OmitDuplicateNamespaces));
                }
            }
        }

        /// <summary>
        /// Writes customXml into the first part whose root is in the config's namespace, replacing
        /// its content, or into a newly added part when none exists. Only config.XmlNameSpace
        /// decides which part is used, so customXml needs its root in that namespace or later
        /// lookups will not find it.
        /// </summary>
        public void Save(XmlConfig config, string customXml, bool forceReplacePart = false, IList<string> changedList = null)
        {
            CustomXmlPart part = (CustomXmlPart)GetCustomXmlPart(config.XmlNameSpace);
            if (part == null)
            {
                part = this._document.MainDocumentPart.AddCustomXmlPart(CustomXmlPartType.CustomXml);
            }

            SaveCustomXml(part, customXml, config.XmlNameSpace);
        }

        /// <summary>
        /// Returns the first part whose root element's namespace equals xmlNamespace exactly, or
        /// null when none matches. The result is typed as object, so callers cast it to
        /// CustomXmlPart. Only the start of each part is read.
        /// </summary>
        public object GetCustomXmlPart(string xmlNamespace)
        {

            foreach (var customPart in _document.MainDocumentPart.CustomXmlParts)
            {
                using (XmlTextReader reader = new XmlTextReader(customPart.GetStream(FileMode.Open, FileAccess.Read)))
                {
                    reader.MoveToContent();
                    if (reader.NamespaceURI.ToString().Equals(xmlNamespace))
                        return customPart;
                }
            }

            return null;
        }

        private CustomXmlPart GetOrCreateCustomXmlPart(XmlConfig config)
        {
            var part = (CustomXmlPart)GetCustomXmlPart(config.XmlNameSpace);
            if (part != null)
            {
                return part;
            }
            else
            {
                XNamespace ns = (XNamespace)config.XmlNameSpace;

                // Define some XML in an XElement object.
                XElement element = new XElement(ns + config.RootElemenName);
                string customXml = element.ToString(SaveOptions.DisableFormatting);
                return CreateNewCustomXmlPart(customXml, config.XmlNameSpace);
            }

        }

        private CustomXmlPart CreateNewCustomXmlPart(string customXml, string xmlNamespace)
        {
            CustomXmlPart part = this._document.MainDocumentPart.AddCustomXmlPart(CustomXmlPartType.CustomXml);
            SaveCustomXml(part, customXml, xmlNamespace);
            return part;
        }

        /// <summary>
        /// Replaces the part's content with the UTF-8 bytes of customXml and makes sure the part
        /// has a properties part with a data store item. The item, its braced GUID ItemId and its
        /// schema reference to xmlNamespace are created only when the item is missing, so repeated
        /// saves into the same part keep the first ItemId and schema reference.
        /// </summary>
        private void SaveCustomXml(CustomXmlPart part, string customXml, string xmlNamespace)
        {
            using (MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(customXml)))
            {
                part.FeedData(ms);

                //create the custom xml properties part
                if (part.CustomXmlPropertiesPart == null)
                    part.AddNewPart<CustomXmlPropertiesPart>();

                var propertiesPart = part.CustomXmlPropertiesPart;

                //create the datastore item
                if (propertiesPart.DataStoreItem == null)
                {
                    DataStoreItem di = new DataStoreItem() { ItemId = (StringValue)Guid.NewGuid().ToString("B") };
                    propertiesPart.DataStoreItem = di;

                    //create a schema reference to appear later in the custom properties
                    if (propertiesPart.DataStoreItem.SchemaReferences == null)
                    {
                        propertiesPart.DataStoreItem.SchemaReferences = new SchemaReferences();
                        propertiesPart.DataStoreItem.SchemaReferences.Append(new SchemaReference() { Uri = (StringValue)xmlNamespace });
                    }
                }
            }
        }

        /// <summary>
        /// Looks up one entry by id in a parsed copy of the part, returning null when the part or
        /// the entry is missing. Edits to the result are not saved.
        /// </summary>
        public XElement GetById(XmlConfig config, string id)
        {
            if (GetCustomXmlPart(config.XmlNameSpace) is CustomXmlPart part)
                return DataStoreHelper.FindElementById(config, XElement.Parse(GetCustomPartContent(part), LoadOptions.PreserveWhitespace), id);
            return null;
        }

        /// <summary>
        /// Removes each listed id from the stored part and ignores ids with no match. An empty ids
        /// array returns before the part is looked up, and a missing part leaves the document
        /// untouched. Otherwise the part is deleted and saved again even when nothing matched,
        /// which gives it a new ItemId.
        /// </summary>
        public void Remove(XmlConfig config, params string[] ids)
        {
            if (ids.Length == 0)
                return;

            var customPart = (CustomXmlPart)GetCustomXmlPart(config.XmlNameSpace);
            if (customPart != null)
            {
                XElement xmlTree1 = XElement.Parse(GetCustomPartContent(customPart), LoadOptions.PreserveWhitespace);

                foreach (var id in ids)
                {
                    var element = DataStoreHelper.FindElementById(config, xmlTree1, id);

                    if (element != null)
                        element.Remove();
                }

                _document.MainDocumentPart.DeletePart(customPart);

                Save(config, xmlTree1.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
        }

        /// <summary>
        /// Deletes only the first part whose root is in xmlNamespace, and does nothing when none
        /// matches.
        /// </summary>
        public void DeleteCustomXmlPart(string xmlNamespace)
        {
            var customPart = (CustomXmlPart)GetCustomXmlPart(xmlNamespace);
            if (customPart != null)
            {
                _document.MainDocumentPart.DeletePart(customPart);
            }

            return;
        }

    }
}
