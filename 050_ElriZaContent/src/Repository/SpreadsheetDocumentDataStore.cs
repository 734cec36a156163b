/*
 * Keeps XML data in the custom XML parts of a spreadsheet package, finding each part by the
 * namespace of its root element. Reads open each part's stream and check the root namespace. The
 * first matching part is parsed, or serialized as it is. Edits follow a fixed order: get or create
 * the part, parse its content, change the tree in memory, delete the old part, then call Save.
 * Save writes the result into a part for that namespace, adding one when none is found. It then
 * makes sure the part has a properties part with a data store item and a schema reference to the
 * namespace.
 */
using DocumentFormat.OpenXml.Packaging;
using ElriZa.Content.Models;
using ElriZa.Utilities.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace ElriZa.Content.Repository
{
    public class SpreadsheetDocumentDataStore : IDataStore
    {
        private readonly SpreadsheetDocument _document;

        public SpreadsheetDocumentDataStore(SpreadsheetDocument document)
        {
            _document = document;
        }

        /// <summary>
        /// True only when a part exists for the namespace and its root has at least one child
        /// element.
        /// </summary>
        public bool HasElements(string xmlNamespace)
        {
            var elemXml = Get(xmlNamespace);
            return elemXml != null && elemXml.HasElements;
        }

        /// <summary>
        /// Looks only at direct children of the root, unlike the Descendants-based helpers, and
        /// gives an empty string when the part or the child is missing.
        /// </summary>
        public string ReadElementValue(XmlConfig config, string elementName)
        {
            var elemXml = Get(config.XmlNameSpace);
            if (elemXml != null)
            {
                XNamespace ns = config.EntityHasNamespace ? config.XmlNameSpace : string.Empty;
                var elemId = elemXml.Element(ns + elementName);
                if (elemId != null)
                {
                    return elemId.Value;
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// Collects, by root namespace, every part whose namespace is in customParts. Only the
        /// first part per namespace is kept, so a later duplicate is ignored. When base64Encode is
        /// set, each value is the Base64 form of the raw text.
        /// </summary>
        public Dictionary<string, string> GetCustomXmls(ICollection<string> customParts, bool base64Encode = false)
        {
            var list = new Dictionary<string, string>();
            foreach (var part in _document.WorkbookPart.CustomXmlParts)
            {
                using (var stream = part.GetStream(FileMode.Open, FileAccess.Read))
                {
                    using (XmlTextReader reader = new XmlTextReader(stream))
                    {
                        reader.MoveToContent();
                        string xmlNamespace = reader.NamespaceURI;
                        if (customParts.Contains(xmlNamespace) && !list.ContainsKey(xmlNamespace))
                        {
                            using (var sr = new StreamReader(stream))
                            {
                                // The reader has already moved past the start of the stream to
                                // find the root, so the position is reset before reading the full
                                // text.
                                stream.Position = 0;
                                string customXml = base64Encode ? sr.ReadToEnd().Base64Encode() : sr.ReadToEnd();
                                list.Add(xmlNamespace, customXml);
                            }
                        }
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Returns the first part whose root namespace matches exactly, as a parsed tree with
        /// whitespace kept. It returns null when none matches. Each call reads the package again,
        /// so changes to the returned element are not stored until Save is called.
        /// </summary>
        public XElement Get(string xmlNamespace)
        {
            foreach (var part in _document.WorkbookPart.CustomXmlParts)
            {
                using (var stream = part.GetStream(FileMode.Open, FileAccess.Read))
                {
                    using (XmlTextReader reader = new XmlTextReader(stream))
                    {
                        reader.MoveToContent();
                        if (reader.NamespaceURI.Equals(xmlNamespace))
                        {
                            using (var sr = new StreamReader(stream))
                            {
                                stream.Position = 0;
                                return XElement.Parse(sr.ReadToEnd(), LoadOptions.PreserveWhitespace);
                            }
                        }
                    }
                }
            }
            return null;
        }

        private string GetCustomPartContent(CustomXmlPart part)
        {
            using (var sr = new StreamReader(part.GetStream()))
            {
                return sr.ReadToEnd();
            }
        }

        /// <summary>
        /// Replaces the item with this id if one exists. Otherwise the new item is inserted before
        /// the child at index position, or appended. For example, with children A, B, C and
        /// position 1, the item goes before B and ends up at index 1. With position 5 or -1, it
        /// goes after C.
        /// </summary>
        public void AddOrUpdate(XmlConfig config, string id, string xml, int position = -1)
        {
            var part = GetOrCreateCustomXmlPart(config);
            if (part != null)
            {
                var doc = XElement.Parse(GetCustomPartContent(part), LoadOptions.PreserveWhitespace);
                var el = XElement.Parse(xml, LoadOptions.PreserveWhitespace);
                var found = DataStoreHelper.FindElementById(config, doc, id);
                if (found != null)
                {
                    found.ReplaceWith(el);
                }
                else
                {
                    if (position > -1
                        && doc.Elements().ElementAtOrDefault(position) is XElement itemAfter
                        && itemAfter != null)
                    {
                        itemAfter.AddBeforeSelf(el);
                    }
                    else
                    {
                        doc.Add(el);
                    }
                }
                // The old part is deleted first, so GetCustomXmlPart in Save finds no part for
                // this namespace and Save adds a fresh part with the new content.
                _document.WorkbookPart.DeletePart(part);
                Save(config, doc.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
        }

        /// <summary>
        /// Appends without checking ids, so calling it twice with the same item stores two copies.
        /// </summary>
        public void Add(XmlConfig config, string xml)
        {
            var part = GetOrCreateCustomXmlPart(config);
            if (part != null)
            {
                var doc = XElement.Parse(GetCustomPartContent(part), LoadOptions.PreserveWhitespace);
                var el = XElement.Parse(xml, LoadOptions.PreserveWhitespace);
                doc.Add(el);
                _document.WorkbookPart.DeletePart(part);
                Save(config, doc.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
        }

        /// <summary>
        /// Merges by element name, not by id. Each top-level child of the incoming XML replaces the
        /// first stored child with the same name, or is appended when there is none.
        /// </summary>
        public void CreateOrUpdate(XmlConfig config, string xml)
        {
            XElement custXml = XElement.Parse(xml, LoadOptions.PreserveWhitespace);
            var part = GetOrCreateCustomXmlPart(config);
            if (part != null)
            {
                var doc = XElement.Parse(GetCustomPartContent(part), LoadOptions.PreserveWhitespace);
                foreach (var el in custXml.Elements())
                {
                    var found = doc.Elements().FirstOrDefault(a => a.Name == el.Name);
                    if (found != null)
                    {
                        found.ReplaceWith(el);
                    }
                    else
                    {
                        doc.Add(el);
                    }
                }
                _document.WorkbookPart.DeletePart(part);
                Save(config, doc.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
            else
            {
                Save(config, custXml.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
        }

       
        /// <summary>
        /// Adds items from precCustomXml only when their id is not already in the stored part, so
        /// stored items win on a clash. Each item in precCustomXml needs an Id in the configured
        /// form. When the stored part is missing or has no children, precCustomXml is saved as it
        /// is.
        /// </summary>
        public void CombineCustomXml(XmlConfig config, XElement precCustomXml)
        {
            if (precCustomXml != null)
            {
                var combinedCustomXml = this.Get(config.XmlNameSpace);
                if (combinedCustomXml != null && combinedCustomXml.Elements().Count() != 0)
                {
                    foreach (XElement preceedingNode in precCustomXml.Elements())
                    {
                        var id = DataStoreHelper.GetElementId(config, preceedingNode);
                        if (DataStoreHelper.FindElementById(config, combinedCustomXml, id) == null)
                        {
                            combinedCustomXml.Add(preceedingNode);
                        }
                    }

                    Save(config, combinedCustomXml.ToString(SaveOptions.OmitDuplicateNamespaces));
                }
                else
                {
                    Save(config, precCustomXml.ToString(SaveOptions.OmitDuplicateNamespaces));
                }
            }

        }



        /// <summary>
        /// Finds a part for the namespace or adds a new one. SaveCustomXml then writes customXml
        /// into it through FeedData, which replaces the part's content.
        /// </summary>
        public void Save(XmlConfig config, string customXml, bool forceReplacePart = false, IList<string> changedList = null)
        {
            var part = (GetCustomXmlPart(config.XmlNameSpace) as CustomXmlPart) ?? _document.WorkbookPart.AddCustomXmlPart(CustomXmlPartType.CustomXml);

            SaveCustomXml(part, customXml, config.XmlNameSpace);
        }

        /// <summary>
        /// Returns object, so callers cast it or pattern-match it to CustomXmlPart. The result is
        /// the first part whose root element is in the given namespace, or null.
        /// </summary>
        public object GetCustomXmlPart(string xmlNamespace)
        {
            foreach (var part in _document.WorkbookPart.CustomXmlParts)
            {
                using (XmlTextReader reader = new XmlTextReader(part.GetStream(FileMode.Open, FileAccess.Read)))
                {
                    reader.MoveToContent();
                    if (reader.NamespaceURI.Equals(xmlNamespace))
                    {
                        return part;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// A new part starts as an empty root element named RootElemenName in the configured
        /// namespace. Callers can then parse it and add items the same way as for an existing part.
        /// </summary>
        private CustomXmlPart GetOrCreateCustomXmlPart(XmlConfig config)
        {
            var i = (GetCustomXmlPart(config.XmlNameSpace) as CustomXmlPart);
            if (i != null)
            {
                return i;
            }
            else
            {
                XElement root = new XElement((XNamespace)config.XmlNameSpace + config.RootElemenName);
                string customXml = root.ToString(SaveOptions.DisableFormatting);
                return CreateNewCustomXmlPart(customXml, config.XmlNameSpace);
            }
        }


        private CustomXmlPart CreateNewCustomXmlPart(string customXml, string xmlNamespace)
        {
            var part = _document.WorkbookPart.AddCustomXmlPart(CustomXmlPartType.CustomXml);
            SaveCustomXml(part, customXml, xmlNamespace);
            return part;
        }

       

        /// <summary>
        /// The text is written as UTF-8 bytes.
        /// </summary>
        private void SaveCustomXml(CustomXmlPart part, string customXml, string xmlNamespace)
        {
            using (MemoryStream ms = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(customXml)))
            {
                part.FeedData(ms);
                // The properties part is created only if missing, so a part that already has one
                // keeps it.
                if (part.CustomXmlPropertiesPart == null)
                    part.AddNewPart<CustomXmlPropertiesPart>();

                var p = part.CustomXmlPropertiesPart;
                // The data store item and its schema reference are set only on first creation. The
                // item id is a new GUID in braced form, and later saves leave both unchanged.
                if (p.DataStoreItem == null)
                {
                    p.DataStoreItem = new DocumentFormat.OpenXml.CustomXmlDataProperties.DataStoreItem()
                    {
                        ItemId = Guid.NewGuid().ToString("B")
                    };
                    if (p.DataStoreItem.SchemaReferences == null)
                    {
                        p.DataStoreItem.SchemaReferences = new DocumentFormat.OpenXml.CustomXmlDataProperties.SchemaReferences();
                        p.DataStoreItem.SchemaReferences.Append(new DocumentFormat.OpenXml.CustomXmlDataProperties.SchemaReference()
                        {
                            Uri = xmlNamespace
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Parses the part on each call. The element returned belongs to that fresh tree, so
        /// changing it has no effect on the stored part.
        /// </summary>
        public XElement GetById(XmlConfig config, string id)
        {
            if (GetCustomXmlPart(config.XmlNameSpace) is CustomXmlPart part)
            {
                var doc = XElement.Parse(GetCustomPartContent(part), LoadOptions.PreserveWhitespace);
                return DataStoreHelper.FindElementById(config, doc, id);
            }
            else
            {
                return null;
            }
        }

        public void Remove(XmlConfig config, params string[] ids)
        {
            // An empty ids array or a missing part leaves the package unchanged. Ids that are not
            // found are skipped, and the part is still rewritten.
            if (ids.Length > 0 && GetCustomXmlPart(config.XmlNameSpace) is CustomXmlPart part)
            {
                var doc = XElement.Parse(GetCustomPartContent(part), LoadOptions.PreserveWhitespace);
                foreach (var id in ids)
                {
                    var el = DataStoreHelper.FindElementById(config, doc, id);
                    if (el != null) el.Remove();
                }
                _document.WorkbookPart.DeletePart(part);
                Save(config, doc.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
        }

        public void DeleteCustomXmlPart(string xmlNamespace)
        {
            if (GetCustomXmlPart(xmlNamespace) is CustomXmlPart part)
            {
                _document.WorkbookPart.DeletePart(part);
            }
        }

    }

}
