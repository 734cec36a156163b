/*
 * Stores and edits XML data kept in a Word document's custom XML parts. It reaches the parts
 * through a late-bound document object and casts them to the Office CustomXMLPart and
 * CustomXMLNode interop types. Each operation first finds the part for a namespace through
 * GetCustomXmlPart. Reads parse the part's XML text into LINQ to XML. Writes either edit nodes in
 * place by XPath, or delete the part and add a rebuilt one, as Save with replacement, Add and
 * CombineCustomXml do. The generated XPath strings use the prefix ns0, which the node-by-node save
 * paths bind to the config's namespace.
 */
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using DocumentFormat.OpenXml.Packaging;
using ElriZa.Content.Models;
using ElriZa.Utilities.Extensions;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.IO;

namespace ElriZa.Content.Repository
{
    /// <summary>
    /// Implements IDataStore over the one document passed to the constructor and held for the
    /// instance's lifetime.
    /// </summary>
    public class WordDocumentDataStore : IDataStore
    {
        /// <summary>
        /// Late-bound, so member errors only surface when a call runs; only its CustomXMLParts
        /// collection is used here.
        /// </summary>
        private dynamic _document;

        public WordDocumentDataStore(dynamic document)
        {
            _document = document;
        }

        /// <summary>
        /// Checks the if the document contains a custom XML part with the specified namespace and
        /// returns the XML part if it exists.
        /// </summary>
        /// <param name="xmlNamespace">Part to be searhed</param>
        /// <returns></returns>
        public XElement Get(string xmlNamespace)
        {
            // A missing part yields null rather than an empty element, and GetById, HasElements,
            // ReadElementValue and CombineCustomXml all branch on that null.
            var customPart = (Microsoft.Office.Core.CustomXMLPart)GetCustomXmlPart(xmlNamespace);
            if (customPart == null)
            {
                return null;
            }

            // Every element with this local name, in the root's default namespace, gets
            // xml:space="preserve" below, which marks its whitespace as significant; whitespace is
            // also kept while reading.
            string nodeName = "Test";

            XmlReaderSettings settings = new XmlReaderSettings
            {
                IgnoreWhitespace = false
            };

            using (XmlReader reader = XmlReader.Create(new StringReader(customPart.XML), settings))
            {
                var xml = XDocument.Load(reader);
                // Only the root's default namespace is searched, so same-named elements in any
                // other namespace are not marked.
                XNamespace w = xml.Root.GetDefaultNamespace();
                XNamespace space = XNamespace.Xml;
                foreach (XElement name in xml.Descendants(w + nodeName))
                {
                    name.SetAttributeValue(space + "space", "preserve");
                }

                // The root belongs to an XDocument parsed from the part's text, so editing it does
                // not change the part until it is saved back.
                return xml.Root;
            }
        }

        /// <summary>
        /// Save customXml
        /// </summary>
        /// <param name="config"></param>
        /// <param name="xml"></param>
        public void Save(XmlConfig config, string xml, bool forceReplacePart = false, IList<string> changedList = null)
        {
            // Only the config whose namespace equals LeapTableFieldsConfig's is saved node by
            // node, and only when forceReplacePart is false; every other case deletes the existing
            // part and adds the whole string as a new part, ignoring changedList.
            if (!forceReplacePart &&
                config.XmlNameSpace == XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace)
            {
                SaveByReplacingNodeByNode(config, xml, changedList);
            }

            else
            {
                var customPart = (Microsoft.Office.Core.CustomXMLPart)GetCustomXmlPart(config.XmlNameSpace);
                if (customPart != null)
                {
                    customPart.Delete();
                }

                // GetCustomXmlPart finds parts by namespace, so the string's root must be in
                // config.XmlNameSpace for later calls to find this part.
                _document.CustomXMLParts.Add(xml);
            }

        }

        List<string> TransformToXpaths(XmlConfig config, IList<string> ids)
        {
            List<string> result = new List<string>();
            foreach (var id in ids)
            {
                string xpath = string.Empty;
                if (config.HasIdOnEntityTag)
                {
                    xpath = "/ns0:" + config.RootElemenName + "[1]/" + config.ElementName + "-" + id + "[1]";
                }
                else
                {
                    string idName = config.UsingElementsForData ? "ns0:Id" : "@Id";
                    xpath = "/ns0:" + config.RootElemenName + "[1]/ns0:" + config.ElementName + "[" + idName + "='" + id + "']";
                }

                result.Add(xpath);
            }

            return result;
        }

        /// <summary>
        /// Walks the children of the existing part's root. For each child that passes
        /// IsInChangedList, it looks up the same XPath in the new XML and either replaces the
        /// part's node with the new subtree or queues it for deletion. Nodes present only in the
        /// new XML are never added, and a missing part makes the call do nothing.
        /// </summary>
        private void SaveByReplacingNodeByNode(XmlConfig config, string xml, IList<string> changedList = null)
        {
            XmlNamespaceManager xmlnsManager = new XmlNamespaceManager(new NameTable());
            xmlnsManager.AddNamespace("ns0", config.XmlNameSpace);

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.PreserveWhitespace = true;
            xmlDoc.LoadXml(xml);
            var customPart = (Microsoft.Office.Core.CustomXMLPart)
                GetCustomXmlPart(config.XmlNameSpace);

            // Left null when no list is given; IsInChangedList then accepts every node.
            List<string> changedListXpaths = null;
            if (changedList != null)
            {
                changedListXpaths = TransformToXpaths(config, changedList);
            }

            if (customPart != null)
            {
                List<Microsoft.Office.Core.CustomXMLNode> existingNodesNotInXml =
                    new List<Microsoft.Office.Core.CustomXMLNode>();
                // A node is handled only when node.XPath, the path Office reports for it, exactly
                // equals one of the strings built by TransformToXpaths. The new XML is then
                // queried with that same path, with ns0 resolved through xmlnsManager.
                foreach (Microsoft.Office.Core.CustomXMLNode node in customPart.SelectNodes("*/*"))
                {
                    if (IsInChangedList(changedListXpaths, node.XPath))
                    {
                        var newNodeFromXml = xmlDoc.SelectSingleNode(node.XPath, xmlnsManager);
                        // new node exist in the xml to be saved so replace old node with this one!
                        if (newNodeFromXml != null)
                        {
                            node.ParentNode.ReplaceChildSubtree(newNodeFromXml.OuterXml, node);
                        }
                        else
                        {
                            // new node has removed so we have to remove entire node as well!
                            existingNodesNotInXml.Add(node);
                        }
                    }

                }

                // Deleting after the loop keeps the node list being enumerated from changing
                // during the walk.
                foreach (var nodeToRemove in existingNodesNotInXml)
                {
                    nodeToRemove.Delete();
                }

            }
        }

        /// <summary>
        /// A null list counts every path as changed; otherwise the match is an exact,
        /// case-sensitive string comparison.
        /// </summary>
        private bool IsInChangedList(IList<string> changedListXpaths, string xpath)
        {
            return changedListXpaths == null || changedListXpaths.Contains(xpath);
        }

        /// <summary>
        /// This process is optimized for performance by avoiding to replace
        /// entire xml but only nodes that are changed.
        /// </summary>
        /// <param name="config"></param>
        /// <param name="xml"></param>
        /// <param name="changedList"></param>
        public void SaveChangedCustomXml(XmlConfig config, string xml, List<string> changedList)
        {
            // Walks the changed ids rather than the part. It replaces only nodes found both in the
            // part and in the new XML, never adds or deletes, and skips ids missing on either
            // side. changedList must not be null, because TransformToXpaths enumerates it, and the
            // new XML is loaded without PreserveWhitespace.
            var customPart = (Microsoft.Office.Core.CustomXMLPart)GetCustomXmlPart(config.XmlNameSpace);
            if (customPart != null)
            {
                XmlNamespaceManager xmlnsManager = new XmlNamespaceManager(new NameTable());
                xmlnsManager.AddNamespace("ns0", config.XmlNameSpace);

                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(xml);
                var originalXpaths = TransformToXpaths(config, changedList);

                // Only modify nodes that have been changed!
                foreach (var xpath in originalXpaths)
                {
                    var originalNode = customPart.SelectSingleNode(xpath);
                    if (originalNode != null)
                    {
                        // Get the same node from our new xml data
                        var newNode = xmlDoc.SelectSingleNode(xpath, xmlnsManager);
                        if (newNode != null)
                        {
                            // and replace node with new version!
                            originalNode.ParentNode.ReplaceChildSubtree(newNode.OuterXml, originalNode);
                        }
                    }
                }
            }
        }

        private string CreateXpathFromConfig(XmlConfig config, string id)
        {
            var element = config.HasIdOnEntityTag ? config.ElementName + "-" + id : config.ElementName;
            var xpath = string.Empty;
            var idCondition = config.UsingElementsForData ?
                "Id='" + id + "'"
                : "@Id='" + id + "'";
            if (config.EntityHasNamespace)
            {
                xpath = "//ns0:" + element + "[ns0:" + idCondition + "]";
            }
            else
            {
                xpath = "//" + element + "[" + idCondition + "]";
            }

            return xpath;
        }

        /// <summary>
        /// Ensures the part exists, then replaces the node matched by CreateXpathFromConfig with
        /// xml. If nothing matches, it inserts a placeholder element under the root and swaps it
        /// for xml, since AddNode only creates an element by name while ReplaceChildSubtree accepts
        /// a full XML string.
        /// </summary>
        public void AddOrUpdate(XmlConfig config, string id, string xml, int position = -1)
        {
            var customPart = GetOrCreateCustomXmlPart(config);

            if (customPart != null)
            {
                var xpath = CreateXpathFromConfig(config, id);
                var existingNode = customPart.SelectSingleNode(xpath);
                //update the existing node.
                if (existingNode != null)
                {
                    existingNode.ParentNode.ReplaceChildSubtree(xml, existingNode);
                }
                else
                {
                    //Add the new node.
                    //Selects the root node.
                    var root = customPart.SelectSingleNode("/ns0:" + config.RootElemenName + "[1]");

                    // The id in the placeholder name lets the //PLACEHOLDER-id lookup below find
                    // this insertion.
                    var smallxpath = "PLACEHOLDER-" + id;


                    // position is zero-based while XPath position() is one-based, hence the +1.
                    // Example: position 2 selects the third child and passes it as the next
                    // sibling, so the new node lands before it at index 2. A position past the
                    // last child yields null, the same value the append branch passes.
                    if (position > -1)
                    {
                        //Get the node at the given position.
                        var grpCourse = customPart.SelectSingleNode(string.Format("/ns0:{0}[1]/*[position()=" + (position + 1) + "]", config.RootElemenName));


                        customPart.AddNode(root, smallxpath, "", grpCourse, Microsoft.Office.Core.MsoCustomXMLNodeType.msoCustomXMLNodeElement, "");
                    }
                    else
                    {
                        customPart.AddNode(root, smallxpath, "", null, Microsoft.Office.Core.MsoCustomXMLNodeType.msoCustomXMLNodeElement, "");
                    }

                    // The lookup has no prefix; it relies on the placeholder being created with an
                    // empty namespace argument.
                    var node = customPart.SelectSingleNode("//" + smallxpath);
                    if (node != null)
                    {
                        node.ParentNode.ReplaceChildSubtree(xml, node);
                    }
                }
            }
        }

        /// <summary>
        /// Parses the whole part through Get. Returns null when the part is missing, otherwise
        /// whatever FindElementById returns.
        /// </summary>
        public XElement GetById(XmlConfig config, string id)
        {
            var document = Get(config.XmlNameSpace);
            if (document != null)
            {
                return DataStoreHelper.FindElementById(config, document, id);
            }

            return null;
        }

        /// <summary>
        /// Each id is handled on its own, and SelectSingleNode means at most one node is deleted
        /// per id. Unmatched ids, an empty array and a missing part all do nothing.
        /// </summary>
        public void Remove(XmlConfig config, params string[] ids)
        {
            if (ids.Length == 0) return;
            var customPart = (Microsoft.Office.Core.CustomXMLPart)GetCustomXmlPart(config.XmlNameSpace);
            if (customPart != null)
            {
                foreach (var id in ids)
                {
                    var xpath = CreateXpathFromConfig(config, id);
                    var existingNode = customPart.SelectSingleNode(xpath);
                    if (existingNode != null)
                    {
                        existingNode.Delete();
                    }
                }
            }
        }

        /// <summary>
        /// Office collections are indexed from 1, so list[1] is the first part with this namespace,
        /// and any further parts with it are never reached by this class. Returned as object, so
        /// callers cast it.
        /// </summary>
        public object GetCustomXmlPart(string xmlNamespace)
        {
            var list = _document.CustomXMLParts.SelectByNamespace(xmlNamespace);
            if (list.Count > 0)
            {
                return list[1];
            }

            return null;
        }

        /// <summary>
        /// Deletes only the first part with the namespace, as found by GetCustomXmlPart.
        /// </summary>
        public void DeleteCustomXmlPart(string xmlNamespace)
        {
            var customPart = (Microsoft.Office.Core.CustomXMLPart)GetCustomXmlPart(xmlNamespace);
            if (customPart != null)
            {
                customPart.Delete();
            }
        }

        /// <summary>
        /// Checks if the custom XML part exists else creates it.
        /// </summary>
        /// <param name="config"></param>
        /// <returns></returns>
        private Microsoft.Office.Core.CustomXMLPart GetOrCreateCustomXmlPart(XmlConfig config)
        {
            //Get the custom XML part and create it if it does not exist
            var part = (Microsoft.Office.Core.CustomXMLPart)GetCustomXmlPart(config.XmlNameSpace);
            // A new part holds just an empty root element named RootElemenName, with the config's
            // namespace as its default namespace, serialized without formatting.
            if (part == null)
            {
                var trafficSourceXDocument = new XElement((XNamespace)config.XmlNameSpace + config.RootElemenName);
                return (Microsoft.Office.Core.CustomXMLPart)_document.CustomXMLParts.Add(trafficSourceXDocument.ToString(SaveOptions.DisableFormatting));
            }

            return part;
        }

        /// <summary>
        /// Maps each namespace that has a part to its raw or base64-encoded XML text; namespaces
        /// without a part are left out. Dictionary.Add throws if customParts repeats a namespace.
        /// </summary>
        public Dictionary<string, string> GetCustomXmls(ICollection<string> customParts, bool base64Encode = false)
        {
            var xmlParts = new Dictionary<string, string>();
            foreach (var customPart in customParts)
            {
                var currentCustomXmlPart = (Microsoft.Office.Core.CustomXMLPart)GetCustomXmlPart(customPart);
                if (currentCustomXmlPart != null)
                {
                    var text = base64Encode ?
                        currentCustomXmlPart.XML.Base64Encode() : currentCustomXmlPart.XML;
                    xmlParts.Add(customPart, text);
                }
            }

            return xmlParts;
        }

        /// <summary>
        /// Appends xml as the last child of the root by rebuilding the part: the part's text is
        /// parsed, the element added, the old part deleted and the result added as a new part. xml
        /// must be a single well-formed element, or XElement.Parse throws.
        /// </summary>
        public void Add(XmlConfig config, string xml)
        {
            var part = GetOrCreateCustomXmlPart(config);
            if (part != null)
            {
                var customisedGroupsXmlDoc = XElement.Parse(part.XML);
                var customisedGroupsXml = XElement.Parse(xml);
                customisedGroupsXmlDoc.Add(customisedGroupsXml);
                part.Delete();
                // OmitDuplicateNamespaces drops repeated namespace declarations that the appended
                // element would otherwise carry.
                _document.CustomXMLParts.Add(customisedGroupsXmlDoc.ToString(SaveOptions.OmitDuplicateNamespaces));
            }
        }

        /// <summary>
        /// Looks only at direct children of the root. EntityHasNamespace decides whether
        /// elementName is qualified by the config namespace. Returns an empty string, not null,
        /// when the part or element is missing.
        /// </summary>
        public string ReadElementValue(XmlConfig config, string elementName)
        {
            var contentControlCustomXml = Get(config.XmlNameSpace);
            if (contentControlCustomXml != null)
            {
                XNamespace elementNamespace = config.EntityHasNamespace ? config.XmlNameSpace : string.Empty;
                var contentControlCustomXmlElement = contentControlCustomXml.Element(elementNamespace + elementName);
                if (contentControlCustomXmlElement != null)
                {
                    return contentControlCustomXmlElement.Value;
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// False both when the part is missing and when its root has no child elements.
        /// </summary>
        public bool HasElements(string xmlNamespace)
        {
            var current = Get(xmlNamespace);
            return current != null && current.HasElements;
        }

        /// <summary>
        /// Merges a previous part's top-level elements into the current one. Elements whose id is
        /// absent from the current XML are appended, elements already present keep their current
        /// content, and elements with a null or empty id are skipped. The result always replaces
        /// the whole part through Save with forceReplacePart, and a null precCustomXml does
        /// nothing.
        /// </summary>
        public void CombineCustomXml(XmlConfig config, XElement precCustomXml)
        {
            if (precCustomXml != null)
            {
                var currentCustomXml = Get(config.XmlNameSpace);
                // When there is no custom XML to work with yet, take the previous one as it is.
                if (currentCustomXml == null || currentCustomXml.Elements().Count() == 0)
                {
                    Save(config,
                        precCustomXml.ToString(SaveOptions.OmitDuplicateNamespaces), forceReplacePart: true);
                    return;
                }

                // For the LeapAsksConfig namespace, the groups attribute is merged first so its
                // new value is on the root when the part is saved.
                if (config.XmlNameSpace == XmlConverterFactory.LeapAsksConfig.XmlNameSpace)
                {
                    CombineQuestionGroups(currentCustomXml, precCustomXml);
                }

                foreach (var precElement in precCustomXml.Elements())
                {
                    string precElementId = DataStoreHelper.GetElementId(config, precElement);
                    if (!string.IsNullOrEmpty(precElementId))
                    {
                        var existingElement = DataStoreHelper.FindElementById(config, currentCustomXml, precElementId);

                        if (existingElement == null)
                        {
                            // precElement already has a parent, so LINQ to XML adds a copy and
                            // precCustomXml stays unchanged.
                            currentCustomXml.Add(precElement);
                        }
                    }
                }

                Save(config, currentCustomXml.ToString(SaveOptions.OmitDuplicateNamespaces), forceReplacePart: true);
            }
        }

        /// <summary>
        /// Merges the JSON group arrays stored base64-encoded in each root's groups attribute.
        /// Previous groups whose Id already exists are skipped. Each other group's Index is shifted
        /// by the current maximum Index plus the number of root children whose GroupId element is
        /// missing or empty. Example: max 2 and 4 such children give offset 6, so Index 1 becomes
        /// 7.
        /// </summary>
        private void CombineQuestionGroups(XElement containerCustomXml, XElement precCustomXml)
        {
            JArray prGrps = ParseGroups(precCustomXml);
            if (prGrps.Count > 0)
            {
                JArray cGrps = ParseGroups(containerCustomXml);
                var cGrpsIds = cGrps.Select(cG => cG.Value<string>("Id")).ToList();
                // Max is only called on a non-empty array because Enumerable.Max throws on an
                // empty sequence; an empty array gives 0.
                int cGrpsMaxIndex = cGrps.Count > 0 ? cGrps.Max(a => ParseIndex((JObject)a)) : 0;
                var cNotEmptyGroupIds =
                    containerCustomXml
                    .Elements()
                    .Where(e => string.IsNullOrEmpty(e.Element(containerCustomXml.GetDefaultNamespace() + "GroupId")?.Value))
                    .Count();

                foreach (JObject pGrp in prGrps)
                {
                    if (!cGrpsIds.Contains(pGrp.Value<string>("Id")))
                    {
                        var indexNext = cGrpsMaxIndex + cNotEmptyGroupIds;
                        pGrp["Index"] = ParseIndex(pGrp) + indexNext;
                        cGrps.Add(pGrp);
                    }
                }

                // The merged array is written back as compact JSON, base64-encoded, creating the
                // attribute when absent.
                var attr = containerCustomXml.Attribute("groups");
                var grpsEncoded = cGrps.ToString(Newtonsoft.Json.Formatting.None).Base64Encode();
                if (attr == null)
                {
                    containerCustomXml.Add(new XAttribute("groups", grpsEncoded));
                }
                else
                {
                    containerCustomXml.Attribute("groups").Value = grpsEncoded;
                }
            }
        }

        /// <summary>
        /// Throws when Index is missing or its text is not an integer.
        /// </summary>
        private int ParseIndex(JObject grpObj)
        {
            return int.Parse(grpObj["Index"].ToString());
        }

        /// <summary>
        /// A missing or empty attribute gives an empty array; otherwise the value is base64-decoded
        /// and parsed, and JArray.Parse throws unless it is a JSON array.
        /// </summary>
        private JArray ParseGroups(XElement leapAsksCustomXml)
        {
            var result = new JArray();
            var groupAttr = leapAsksCustomXml.Attribute("groups")?.Value;
            if (!string.IsNullOrEmpty(groupAttr))
            {
                result = JArray.Parse(groupAttr.Base64Decode());
            }

            return result;
        }

        /// <summary>
        /// Delegates to Add, so it always appends and never replaces an existing entity with the
        /// same id.
        /// </summary>
        public void CreateOrUpdate(XmlConfig config, string xml)
        {
            Add(config, xml);
        }
    }
}
