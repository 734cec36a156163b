/*
 * Converts model objects of type T to XML text and back with XmlSerializer, shaped by the
 * XmlConfig the converter is built with. A list is written as one root element, RootElemenName in
 * the config namespace, with one child per item. A single entity is written as a lone element
 * named ElementName, or ElementName-id when the config puts ids on entity tags. Reading a list
 * undoes that renaming and strips empty namespace declarations before deserializing, so the
 * serializer only sees the plain element name. Serializers are cached in one static map shared by
 * all T.
 */
using ElriZa.Content.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace ElriZa.Content.Repository
{
    public class XmlConverter<T> : IXmlConverter<T>
    {
        public XmlConfig Config { get; set; }

        /// <summary>
        /// Keyed by type, root element name and root namespace. Without it every call would build a
        /// new serializer, and the XmlSerializer constructor that takes an XmlRootAttribute
        /// generates a new temporary assembly each time. ToXml(entity, id) puts the id into the
        /// root name when ids are on entity tags, so each distinct id adds its own entry.
        /// </summary>
        private static readonly ConcurrentDictionary<Tuple<Type, string, string>, XmlSerializer> serializerCache =
            new ConcurrentDictionary<Tuple<Type, string, string>, XmlSerializer>();

        public string xmlNamespace()
        {
            return Config.XmlNameSpace;
        }

        public XmlConverter(XmlConfig config)
        {
            this.Config = config;
        }

        /// <summary>
        /// Builds the root override for the requested name and namespace, then returns the cached
        /// serializer for that combination. xRoot is used only when the key is not yet cached.
        /// </summary>
        private XmlSerializer CreateXmlSerializer(Type type, string rootElementName, string rootNamespace)
        {
            // The default parameterless constructor puts a root elementname set to the type name
            // We just want the serializer to work on the listElements, so we need to tweak the default

            var xRoot = new XmlRootAttribute();
            xRoot.ElementName = rootElementName;
            xRoot.Namespace = rootNamespace;
            xRoot.DataType = null;
            xRoot.IsNullable = true;

            XmlSerializer serializer = serializerCache.GetOrAdd(Tuple.Create(type, rootElementName, rootNamespace), k => new XmlSerializer(type, xRoot));

            return serializer;
        }

        /// <summary>
        /// Serializes the whole list as a List&lt;T&gt; under the configured root in the config
        /// namespace, without an XML declaration. Line breaks are written as character entities so
        /// a normalizing reader gets them back unchanged. rootAttributes, when given, are added to
        /// the root after the id renaming.
        /// </summary>
        public string ToXml(IList<T> list, IDictionary<string, string> rootAttributes = null)
        {
            var serializer = CreateXmlSerializer(typeof(List<T>), Config.RootElemenName, Config.XmlNameSpace);

            var settings = new XmlWriterSettings()
            {
                NewLineHandling = NewLineHandling.Entitize,
                Encoding = Encoding.UTF8,
                OmitXmlDeclaration = true
            };

            using (var textWriter = new Utf8StringWriter())
            {
                using (var xmlWriter = XmlWriter.Create(textWriter, settings))
                {
                    // Mapping the empty prefix to the config namespace makes it the default
                    // namespace, so no prefixes appear on the written elements.
                    var namespaces = new XmlSerializerNamespaces();
                    namespaces.Add("", Config.XmlNameSpace);
                    serializer.Serialize(xmlWriter, list, namespaces);
                }
                var xml = textWriter.ToString();

                if (Config.HasIdOnEntityTag)
                {
                    // Renames each entry to ElementName-id and moves all descendants into the
                    // entity namespace. For example, AlbeRel with Id 7 becomes AlbeRel-7.
                    xml = AppendIdsOnEachElementsTag(xml);
                }
                if (rootAttributes != null && rootAttributes.Count > 0)
                {
                    xml = this.AddRootAttributes(xml, rootAttributes);
                }
                return xml;
            }
        }

        /// <summary>
        /// Adds each pair as an attribute with no namespace on the root. A key that matches an
        /// attribute already on the root makes XElement.Add throw.
        /// </summary>
        private string AddRootAttributes(string xml, IDictionary<string, string> rootAttributes)
        {
            XElement xRoot = XElement.Parse(xml, LoadOptions.PreserveWhitespace);

            foreach (var attKey in rootAttributes)
            {
                xRoot.Add(new XAttribute(attKey.Key, attKey.Value));
            }
            return xRoot.ToString();
        }


        /// <summary>
        /// Serializes one entity as a lone element named by AppendIdOnElementIfNeeded, placed in
        /// the config namespace only when entities carry it. With LeapTableFieldsConfig and id "3",
        /// the element is LEAPTableField-3 with no namespace. When the declaration is not omitted,
        /// it names UTF-8 because Utf8StringWriter reports that encoding.
        /// </summary>
        public string ToXml(T entity, string id, bool ommitXmlDeclaration = false)
        {
            var elementName = AppendIdOnElementIfNeeded(id);
            var ns = Config.EntityHasNamespace ? Config.XmlNameSpace : string.Empty;
            var serializer = CreateXmlSerializer(typeof(T), elementName, ns);

            var settings = new XmlWriterSettings()
            {
                Encoding = Encoding.UTF8,
                OmitXmlDeclaration = ommitXmlDeclaration
            };

            using (var textWriter = new Utf8StringWriter())
            {
                using (var xmlWriter = XmlWriter.Create(textWriter, settings))
                {

                    var namespaces = new XmlSerializerNamespaces();
                    namespaces.Add("", ns);
                    serializer.Serialize(xmlWriter, entity, namespaces);
                }
                var xml = textWriter.ToString();
                return xml;
            }
        }

        public T ToModel(XElement element)
        {
            return ToModel(element.ToString());
        }

        /// <summary>
        /// Deserializes a single entity whose root is Config.ElementName, in the entity namespace.
        /// Unlike ToListOfModel it does not strip ids from the tag, so an element still named
        /// ElementName-id does not match the expected root.
        /// </summary>
        public T ToModel(string xml)
        {
            using (var input = new StringReader(xml))
            {
                var readerSettings = new XmlReaderSettings();
                readerSettings.ConformanceLevel = ConformanceLevel.Fragment;
                readerSettings.IgnoreWhitespace = true;

                using (var reader = XmlReader.Create(input, readerSettings))
                {
                    var ns = Config.EntityHasNamespace ? Config.XmlNameSpace : string.Empty;
                    var serializer = this.CreateXmlSerializer(typeof(T), Config.ElementName, ns);
                    return (T)serializer.Deserialize(reader);
                }
            }
        }

        /// <summary>
        /// Deserializes the children of root as a List&lt;T&gt;; a null root gives an empty list.
        /// </summary>
        public List<T> ToListOfModel(XElement root)
        {
            if (root == null)
                return new List<T>();

            // The renaming changes the children of the element passed in, not of a copy, so the
            // caller's tree loses its ElementName-id names.
            if (Config.HasIdOnEntityTag)
                root = RemoveIdsOnEachElementsTag(root);

            using (var input = new StringReader(root.ToString().Replace("xmlns=\"\"", " ")))
            {
                var readerSettings = new XmlReaderSettings();
                readerSettings.ConformanceLevel = ConformanceLevel.Fragment;
                readerSettings.IgnoreWhitespace = true;
                readerSettings.IgnoreComments = true;
                using (var reader = XmlReader.Create(input, readerSettings))
                {
                    var serializer = this.CreateXmlSerializer(typeof(List<T>), Config.RootElemenName, Config.XmlNameSpace);
                    return (List<T>)serializer.Deserialize(reader);
                }
            }
        }

        /// <summary>
        /// Blank text gives an empty list. Otherwise the empty namespace declarations are also
        /// removed before the parse, and the parsed root goes through the XElement overload.
        /// </summary>
        public List<T> ToListOfModel(string xml)
        {
            if (string.IsNullOrWhiteSpace(xml))
            {
                return new List<T>();
            }

            var root = XElement.Parse(xml.Replace("xmlns=\"\"", " "), LoadOptions.PreserveWhitespace);
            return ToListOfModel(root);
        }


        /// <summary>
        /// With ids on entity tags, ElementName AlbeRel and id 7 give AlbeRel-7. Otherwise
        /// ElementName is returned unchanged and id is ignored.
        /// </summary>
        private string AppendIdOnElementIfNeeded(string id)
        {
            var elementName = Config.HasIdOnEntityTag
                      ? Config.ElementName + "-" + id
                      : Config.ElementName;

            return elementName;
        }

        /// <summary>
        /// Renames every direct child to ElementName in the entity namespace, whatever its current
        /// name, which reverses AppendIdsOnEachElementsTag.
        /// </summary>
        private XElement RemoveIdsOnEachElementsTag(XElement root)
        {
            var ns = (XNamespace)(Config.EntityHasNamespace ? Config.XmlNameSpace : string.Empty);
            foreach (var element in root.Elements())
            {
                element.Name = ns + Config.ElementName;
            }
            return root;
        }

        private string AppendIdsOnEachElementsTag(string xml)
        {
            //LEAPAsks(xmlns->space) => <LEAPAsk-1>
            var root = XElement.Parse(xml, LoadOptions.PreserveWhitespace);
            var ns = (XNamespace)(Config.EntityHasNamespace ? Config.XmlNameSpace : string.Empty);
            foreach (var element in root.Elements())
            {
                // Every entry must carry an Id, because GetElementId reads Value from the lookup
                // result without a null check.
                var id = GetElementId(element);
                element.Name = ns + (Config.ElementName + "-" + id);
                // Remove namespace on each children elements, it should not specificied as per schema requirement, or Word will also give warning that it may corrupt.
                foreach (var sub in element.Descendants())
                {
                    sub.Name = ns + sub.Name.LocalName;
                }
            }
            return root.ToString();
        }

        /// <summary>
        /// When data is kept in elements, reads the id from a child Id element, in the entity
        /// namespace when entities carry it. Otherwise reads it from an Id attribute with no
        /// namespace.
        /// </summary>
        private string GetElementId(XElement element)
        {
            var id = string.Empty;
            if (Config.UsingElementsForData)
            {
                XNamespace ns = Config.EntityHasNamespace ? Config.XmlNameSpace : string.Empty;
                id = element.Element(ns + "Id").Value;
            }
            // it's using id as attribute
            else
                // Note: using Id instead of ID is to meet customer's schema; "ID" will be messed up when save & load in browser
                id = element.Attribute("Id").Value;

            return id;
        }

        /// <summary>
        /// Collects the root's attributes by local name, skipping only the default namespace
        /// declaration named xmlns. A prefixed declaration such as xmlns:p is kept under its local
        /// name p. Two attributes sharing a local name in different namespaces make Dictionary.Add
        /// throw.
        /// </summary>
        public IDictionary<string, string> GetRootAttributes(string xml)
        {
            Dictionary<string, string> attributes = new Dictionary<string, string>();

            if (string.IsNullOrWhiteSpace(xml))
                return attributes;

            var root = XElement.Parse(xml, LoadOptions.PreserveWhitespace);

            if (root == null)
                return attributes;

            IEnumerable<XAttribute> attrList = root.Attributes();

            foreach (XAttribute aElement in attrList)
            {
                if (aElement.Name != "xmlns")
                {
                    attributes.Add(aElement.Name.LocalName, aElement.Value);
                }
            }

            return attributes;
        }

        /// <summary>
        /// Returns the value of the root attribute whose name has no namespace and equals name, or
        /// an empty string when there is none. Unlike GetRootAttributes, blank xml is not screened
        /// first and goes straight to XElement.Parse.
        /// </summary>
        public string GetRootAttribute(string xml, string name)
        {
            var root = XElement.Parse(xml, LoadOptions.PreserveWhitespace);

            if (root == null)
                return string.Empty;

            IEnumerable<XAttribute> attrList = root.Attributes();

            foreach (XAttribute aElement in attrList)
            {
                if (aElement.Name == name)
                {
                    return aElement.Value;
                }
            }

            return string.Empty;
        }
    }

    /// <summary>
    /// StringWriter reports UTF-16 by default. Reporting UTF-8 instead makes XmlWriter write
    /// encoding="utf-8" in any declaration it emits, matching the writer settings used with it.
    /// </summary>
    public class Utf8StringWriter : StringWriter
    {
        public override Encoding Encoding
        {
            get { return Encoding.UTF8; }
        }
    }
}
