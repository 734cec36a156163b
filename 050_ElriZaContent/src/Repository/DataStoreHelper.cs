/*
 * Looks up and edits entity data inside an XML tree, following an XmlConfig. The config says
 * whether an entity's Id is a child element or an attribute, and whether child names carry the
 * configured namespace. When EntityHasNamespace is false, each method builds names with an empty
 * namespace. The data stores use these helpers to find, read and change items in a part they have
 * already parsed.
 */
using ElriZa.Content.Models;
using System.Linq;
using System.Xml.Linq;

namespace ElriZa.Content.Repository
{
    public static class DataStoreHelper
    {
        /// <summary>
        /// Scans only the direct children of root and returns the first whose Id matches, or null.
        /// Every child scanned before the match must have an Id in the configured form, because
        /// .Value is read from it directly.
        /// </summary>
        public static XElement FindElementById(XmlConfig config, XElement root, string id)
        {
            XElement foundElement;
            if (config.UsingElementsForData == true)
            {
                // An empty string converts to XNamespace.None, so ns + "Id" is then just the local
                // name "Id".
                XNamespace ns = config.EntityHasNamespace ? config.XmlNameSpace : string.Empty;
                foundElement = root.Elements().FirstOrDefault(a => a.Element(ns + "Id").Value == id);
            }
            else
                foundElement = root.Elements().FirstOrDefault(a => a.Attribute("Id").Value == id);
            return foundElement;
        }

        /// <summary>
        /// Reads the Id in the same form FindElementById matches on, so the two can be paired to
        /// find duplicates.
        /// </summary>
        public static string GetElementId(XmlConfig config, XElement element)
        {
            string strId = string.Empty;
            if (config.UsingElementsForData == true)
            {
                XNamespace ns = config.EntityHasNamespace ? config.XmlNameSpace : string.Empty;

                strId = element.Element(ns + "Id").Value;
            }
            else
                strId = element.Attribute("Id").Value;

            return strId;
        }

        public static string ReadChildElementValue(XmlConfig config, XElement element, string childElementName)
        {
            XNamespace ns = config.EntityHasNamespace ? config.XmlNameSpace : string.Empty;

            // Descendants searches the whole subtree, not only direct children, and takes the
            // first match in document order. A missing child gives an empty string.
            var foundElement = element.Descendants(ns + childElementName).FirstOrDefault();
            if (foundElement != null)
            {
                return foundElement.Value;
            }
            return string.Empty;
        }

        public static XElement GetChildElement(XmlConfig config, XElement root, string childElementName)
        {
            XNamespace ns = config.EntityHasNamespace ? config.XmlNameSpace : string.Empty;

            var element = root.Descendants(ns + childElementName).FirstOrDefault();
            return element;
        }

        /// <summary>
        /// Appends the new child after any existing children and does not check whether one with
        /// that name already exists.
        /// </summary>
        public static void AddChildElement(XmlConfig config, XElement root, string childElementName, string value)
        {
            XNamespace ns = config.EntityHasNamespace ? config.XmlNameSpace : string.Empty;

            root.Add(new XElement(ns + childElementName, value));
        }

        /// <summary>
        /// Only changes an element that already exists. If no such descendant is found, the call
        /// does nothing and adds no element.
        /// </summary>
        public static void SetChildElementValue(XmlConfig config, XElement element, string childElementName, string value)
        {
            XNamespace ns = config.EntityHasNamespace ? config.XmlNameSpace : string.Empty;

            var existingElement = element.Descendants(ns + childElementName).FirstOrDefault();
            if (existingElement != null)
            {
                existingElement.Value = value;
            }
        }
    }
}
