/*
 * Reads and writes the child elements of a Word document's custom XML part, found by the
 * LeapWordCustomPartConfig namespace, either through Office interop parts or through an
 * IDataStore. The public interop methods look up the part through ICustomXmlService and send each
 * name and value through WriteOneElement. WriteOneElement does nothing when the part is null or
 * has another namespace. Otherwise AddOrUpdateElementValue replaces the first element of that name
 * under the root, or appends a new one. Values first pass through CleanXmlValue, so characters not
 * allowed in XML are dropped and null becomes empty. CombineWordCustomPart copies each top-level
 * child of one document's part into another's, and the source value wins on matching names.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public partial class LeapWordCustomPartService : ILeapWordCustomPartService
    {
        private const string LEAPWORDCUSTOMPART_ROOT_XPATH = "/ns0:LEAPWordCustomPart[1]";
        private const string LEAP_CURSOR_START_POSITION = "LEAPCursorStartPosition";
        private const string LEAP_CURSOR_END_POSITION = "LEAPCursorEndPosition";
        private const string ELRIZA_PROCESSING = "ElriZaProcessing";
        private const string LEAP_DOCUMENT = "TalveRexument";


        private readonly ICustomXmlService _customXmlService;

        public LeapWordCustomPartService(ICustomXmlService customXmlService)
        {
            _customXmlService = customXmlService;
        }

        public void CombineWordCustomPart(Microsoft.Office.Interop.Word.Document document, Microsoft.Office.Interop.Word.Document container)
        {
            // Both parts are looked up before CombineCustomXml runs on the two documents.
            var documentLeapCustomPart = _customXmlService.GetCustomPartByNameSpaceUri(document, Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig.XmlNameSpace);
            var containerLeapCustomPart = _customXmlService.GetCustomPartByNameSpaceUri(container, Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig.XmlNameSpace);

            // backward compat - combine with default LEAPWordCustomPart namespace.
            _customXmlService.CombineCustomXml(document, container);

            // A document without the part falls back to InitialiseFromVariables; if the
            // container's part is still null, WriteOneElement skips every write below.
            if (documentLeapCustomPart == null)
            {
                documentLeapCustomPart = InitialiseFromVariables(document);
            }

            if (containerLeapCustomPart == null)
            {
                containerLeapCustomPart = InitialiseFromVariables(container);
            }

            var j = 1;
            var documentCustomXmlNode = documentLeapCustomPart.SelectSingleNode(LEAPWORDCUSTOMPART_ROOT_XPATH + "/*[" + j.ToString() + "]");

            while (documentCustomXmlNode != null)
            {
                // BaseName is the local name without any prefix, and Text is the node's text. A
                // container element with the same name is replaced; if there is none, a new
                // element is appended.
                WriteOneElement(containerLeapCustomPart, documentCustomXmlNode.BaseName, documentCustomXmlNode.Text);

                j++;
                documentCustomXmlNode = documentLeapCustomPart.SelectSingleNode(LEAPWORDCUSTOMPART_ROOT_XPATH + "/*[" + j.ToString() + "]");
            }
            
        }

        /// <summary>
        /// Both the start and end elements receive the same text; nothing is written if the
        /// document has no part in this namespace.
        /// </summary>
        public void WriteCursorPosition(Microsoft.Office.Interop.Word.Document document, string positionText)
        {
            var ourCustomPart = _customXmlService.GetCustomPartByNameSpaceUri(document, Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig.XmlNameSpace);

            WriteOneElement(ourCustomPart, LEAP_CURSOR_START_POSITION, positionText);
            WriteOneElement(ourCustomPart, LEAP_CURSOR_END_POSITION, positionText);
        }

        /// <summary>
        /// bool.ToString stores "True" or "False".
        /// </summary>
        public void WriteElriZaProcessing(Microsoft.Office.Interop.Word.Document document, bool isProcessing)
        {
            var ourCustomPart = _customXmlService.GetCustomPartByNameSpaceUri(document, Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig.XmlNameSpace);

            WriteOneElement(ourCustomPart, ELRIZA_PROCESSING, isProcessing.ToString());
        }

        /// <summary>
        /// Works on the IDataStore copy rather than an interop part. If no part is stored under the
        /// namespace, an empty root is saved and read back, so customXmlPart is set before the
        /// values are written.
        /// </summary>
        public void UpdateElriZaProcessing(bool elriZaProcessing, Content.Repository.IDataStore dataStore)
        {
            var config = Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig;
            var customXmlPart = dataStore.Get(config.XmlNameSpace);

            if (customXmlPart == null)
            {
                var content = "<LEAPWordCustomPart xmlns=\"" + config.XmlNameSpace + "\"></LEAPWordCustomPart>";
                
                dataStore.Save(Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig, content);

                customXmlPart = dataStore.Get(config.XmlNameSpace);
            }

            // Both elements are set in memory, then the whole part is saved once as a string.
            customXmlPart.SetElementValue(LEAP_DOCUMENT, true);
            customXmlPart.SetElementValue(ELRIZA_PROCESSING,  elriZaProcessing);

            dataStore.Save(Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig, customXmlPart.ToString());
        }

        /// <summary>
        /// Spaces are removed from each key, so "Matter Name" is written as element "MatterName".
        /// </summary>
        private void WriteElements(Microsoft.Office.Core.CustomXMLPart ourCustomPart, Dictionary<string, string> elementsDictionary)
        {
            var ourNamespace = Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig.XmlNameSpace;
            if (ourCustomPart == null || ourCustomPart.NamespaceURI != ourNamespace)
                return;

            var rootNode = ourCustomPart.SelectSingleNode(LEAPWORDCUSTOMPART_ROOT_XPATH);

            foreach (var item in elementsDictionary)
            {
                var elementName = item.Key.Replace(" ", string.Empty);

                AddOrUpdateElementValue(ourCustomPart, rootNode, elementName, item.Value);
            }

            // The caller's dictionary is emptied after writing, so it cannot be reused to read the
            // values back.
            elementsDictionary.Clear();
        }

        private void WriteOneElement(Microsoft.Office.Core.CustomXMLPart ourCustomPart, string elementName, string elementValue)
        {
            var ourNamespace = Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig.XmlNameSpace;
            if (ourCustomPart == null || ourCustomPart.NamespaceURI != ourNamespace)
                return;

            var rootNode = ourCustomPart.SelectSingleNode(LEAPWORDCUSTOMPART_ROOT_XPATH);

            AddOrUpdateElementValue(ourCustomPart, rootNode, elementName, elementValue);
        }

        private void AddOrUpdateElementValue(Microsoft.Office.Core.CustomXMLPart ourCustomPart, Microsoft.Office.Core.CustomXMLNode rootNode,
            string elementName, string elementValue)
        {
            // Matches only the first element of that name directly under the root.
            var elementNode = ourCustomPart.SelectSingleNode(LEAPWORDCUSTOMPART_ROOT_XPATH + "/" + elementName + "[1]");

            elementValue = CleanXmlValue(elementValue);

            if (elementNode == null)
            {
                // A null next sibling appends the element as the last child of the root, with an
                // empty namespace.
                ourCustomPart.AddNode(rootNode, elementName, "", null, MsoCustomXMLNodeType.msoCustomXMLNodeElement,
                    elementValue);
            }
            else
            {
                // The existing node is replaced by a new one with the same name, namespace and
                // node type but the new value.
                rootNode.ReplaceChildNode(elementNode, elementName, elementNode.NamespaceURI, elementNode.NodeType,
                    elementValue);
            }
        }

        private string CleanXmlValue(string elementValue)
        {
            if (!string.IsNullOrEmpty(elementValue))
            {
                elementValue = new string(elementValue.Where(ch => XmlConvert.IsXmlChar(ch)).ToArray());
            }
            else
            {
                // Null and empty both become string.Empty, so AddNode and ReplaceChildNode never
                // receive null.
                elementValue = string.Empty;
            }

            return elementValue;
        }
    }
}
