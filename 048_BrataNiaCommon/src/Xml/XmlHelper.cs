/*
 * Extension methods for reading, writing and building XElement trees by XPath or attribute name.
 * Typed reads look up a converter for T in a table keyed by exact type and convert the selected
 * element or attribute text; a type with no entry raises InvalidOperationException. Required
 * readers throw XmlException when the node is missing or empty, while the Optional ones and Get
 * with elementMustPresent false return default(T). Set, SetAttr, AddOrUpdate and AddOrUpdateAttr
 * store value.ToString() and return the element they were called on, so calls can be chained.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using Leap.Common.XmlHelper;

namespace BrataNia.Common.Xml
{
    public static class XmlHelper
    {
        /// <summary>
        /// Keys are exact types, so int and int? need separate entries and an enum or other
        /// unlisted type has no converter; the table is static and shared by every call.
        /// </summary>
        private static readonly IDictionary<Type, IStringConverter> Converters =
            new Dictionary<Type, IStringConverter>
            {
                [typeof(short)] = new StringToShort(),
                [typeof(short?)] = new StringToNullableShort(),
                [typeof(int)] = new StringToInt(),
                [typeof(int?)] = new StringToNullableInt32(),
                [typeof(long)] = new StringToInt64(),
                [typeof(long?)] = new StringToNullableInt64(),
                [typeof(Guid)] = new StringToGuid(),
                [typeof(Guid?)] = new StringToNullableGuid(),
                [typeof(DateTime)] = new StringToDateTime(),
                [typeof(DateTime?)] = new StringToNullableDateTime(),
                [typeof(TimeSpan)] = new StringToTimeSpan(),
                [typeof(decimal)] = new StringToDecimal(),
                [typeof(decimal?)] = new StringToNullableDecimal(),
                [typeof(double)] = new StringToDouble(),
                [typeof(double?)] = new StringToNullableDouble(),
                [typeof(string)] = new StringToString(),
                [typeof(bool)] = new StringToBool(),
                [typeof(bool?)] = new StringToNullableBool(),
                [typeof(byte)] = new StringToByte(),
                [typeof(byte?)] = new StringToNullableByte(),
            };

        /// <summary>
        /// Copies the text of the first element matching the XPath into a new CDATA node; the
        /// element itself is not changed.
        /// </summary>
        public static XCData GetCData(this XElement xml, string elementXPath)
        {
            var e = xml.XPathSelectElement(elementXPath);
            if (e == null)
                throw new XmlException(elementXPath + " not found.");
            return new XCData(e.Value);
        }

        /// <summary>
        /// The XPath is evaluated relative to xml and the first match is used. Conversion goes
        /// through ConvertTo, so unparsable text surfaces as an XmlException naming the path:
        /// &lt;n&gt;abc&lt;/n&gt; read as int gives such an XmlException, while read as string it
        /// returns "abc".
        /// </summary>
        public static T Get<T>(this XElement xml, string elementXpath)
        {
            Arguments.EnsureNotNullOrEmpty(elementXpath, "elementXpath can not be null or empty.");
            if(!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            var e = xml.XPathSelectElement(elementXpath);
            if (e == null)
                throw new XmlException(elementXpath + " not found");
            if (string.IsNullOrEmpty(e.Value) && typeof(T).IsSubclassOf(typeof(Nullable)))
                throw new XmlException("value of " + elementXpath + " is null or empty.");
            if (!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            return ConvertTo<T>(elementXpath, e.Value);
        }

        /// <summary>
        /// With elementMustPresent false, a missing element or whitespace-only text yields
        /// default(T), such as 0 for int and null for string. Conversion here calls the converter
        /// directly, so a FormatException is not wrapped.
        /// </summary>
        public static T Get<T>(this XElement xml, string elementXpath, bool elementMustPresent)
        {
            if (elementMustPresent)
                return Get<T>(xml, elementXpath);
            
            Arguments.EnsureNotNullOrEmpty(elementXpath, "elementXpath can not be null or empty.");
            var e = xml.XPathSelectElement(elementXpath);
            if (e == null || string.IsNullOrWhiteSpace(e.Value))
                return default(T);
            if (!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            return (T)Converters[typeof(T)].Convert(e.Value);
        }

        /// <summary>
        /// Converts the element's own Value, which joins the text of all its descendants; blank
        /// text raises ArgumentException rather than XmlException.
        /// </summary>
        public static T Get<T>(this XElement xml)
        {
            if (xml == null)
                throw new ArgumentNullException(nameof(xml));
            if(string.IsNullOrWhiteSpace(xml.Value))
                throw new ArgumentException("value can not be null or empty");
            if (!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException($"converter for type {typeof(T)} not registered.");

            return (T)Converters[typeof(T)].Convert(xml.Value);
        }

        /// <summary>
        /// Reads an attribute of xml itself. A missing or empty attribute raises XmlException, but
        /// whitespace-only values reach the converter, and parse errors are not wrapped.
        /// </summary>
        public static T GetAttr<T>(this XElement xml, string attributeName)
        {
            Arguments.EnsureNotNullOrEmpty(attributeName, "attributeName can not be null or empty.");
            if(!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            var attr = xml.Attribute(attributeName);
            if(attr == null)
                throw new XmlException($"can not found attribute {attributeName} of element {xml.Name.LocalName} ");
            if(string.IsNullOrEmpty(attr.Value))
                throw new XmlException($"attribute {attributeName} of element {xml.Name.LocalName} value can not be empty");
            return (T)Converters[typeof(T)].Convert(attr.Value);
        }

        /// <summary>
        /// Same checks as the one-argument GetAttr, but on the first element selected by
        /// elementXPath; the converter check comes after the lookups, so a missing element is
        /// reported before an unregistered type.
        /// </summary>
        public static T GetAttr<T>(this XElement xml, string elementXPath, string attributeName)
        {
            Arguments.EnsureNotNullOrEmpty(attributeName, "attributeName can not be null or empty.");
            Arguments.EnsureNotNullOrEmpty(elementXPath, "elementXpath can not be null or empty.");
            var e = Find(xml, elementXPath);
            if(e == null)
                throw new XmlException($"specified element {elementXPath} not found. Root: {xml.Name.LocalName}");
            var attr = e.Attribute(attributeName);
            if (attr == null)
                throw new XmlException($"element {elementXPath} does not have attribute {attributeName}. Root: {xml.Name.LocalName}");
            if(attr.Value == string.Empty)
                throw new XmlException($"attribute {attributeName} 's value is empty");
            if (!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException($"converter for {typeof(T)} not reigstered.");
            return (T)Converters[typeof(T)].Convert(attr.Value);
        }
        
        /// <summary>
        /// Only a missing element or exactly empty text returns default(T). Whitespace such as
        /// &lt;n&gt; &lt;/n&gt; goes to the converter, so for int it raises XmlException through
        /// ConvertTo and for string it returns " ".
        /// </summary>
        public static T GetOptional<T>(this XElement xml, string elementXpath)
        {
            Arguments.EnsureNotNullOrEmpty(elementXpath, "elementXpath can not be null or empty.");
            if(!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            var e = xml.XPathSelectElement(elementXpath);
            if (e == null || e.Value == string.Empty)
                return default(T);
            if (!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            return ConvertTo<T>(elementXpath, e.Value);
        }

        /// <summary>
        /// A missing or exactly empty attribute returns default(T); other text is converted, and
        /// parse errors propagate unwrapped.
        /// </summary>
        public static T GetAttrOptional<T>(this XElement xml, string attributeName)
        {
            Arguments.EnsureNotNullOrEmpty(attributeName, "elementXpath can not be null or empty.");
            if(!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            var attr = xml.Attribute(attributeName);
            if (attr == null || attr.Value == string.Empty)
                return default(T);
            return (T)Converters[typeof(T)].Convert(attr.Value);
        }

        /// <summary>
        /// Returns default(T) when the element or the attribute is missing or the attribute value
        /// is blank; whitespace-only values count as absent here, unlike in the one-argument
        /// overload.
        /// </summary>
        public static T GetAttrOptional<T>(this XElement xml, string elementXPath, string attributeName)
        {
            Arguments.EnsureNotNullOrEmpty(elementXPath, "elementXpath can not be null or empty.");
            Arguments.EnsureNotNullOrEmpty(attributeName,"attributeName can not be null or empty.");
            if (!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            var e = xml.XPathSelectElement(elementXPath);
            if (e == null)
                return default(T);
            var attr = e.Attribute(attributeName);
            if (attr == null || string.IsNullOrWhiteSpace(attr.Value))
                return default(T);
            return (T)Converters[typeof(T)].Convert(attr.Value);
        }

        /// <summary>
        /// First element matching the XPath relative to xml, or null.
        /// </summary>
        public static XElement Find(this XElement xml, string elementXpath)
        {
            Arguments.EnsureNotNullOrEmpty(elementXpath,"elementXPath can not be null or empty.");
            return xml.XPathSelectElement(elementXpath);
        }

        /// <summary>
        /// Returns null when either the element or the attribute is missing.
        /// </summary>
        public static XAttribute FindAttr(this XElement xml, string elementXpath, string attributeName)
        {
            Arguments.EnsureNotNullOrEmpty(elementXpath, "elementXPath can not be null or empty.");
            var e = xml.XPathSelectElement(elementXpath);
            return e?.Attribute(attributeName);
        }

        public static IEnumerable<XElement> FindMany(this XElement xml, string elementXpath)
        {
            Arguments.EnsureNotNullOrEmpty(elementXpath, "elementXPath can not be null or empty.");
            return xml.XPathSelectElements(elementXpath);
        }

        /// <summary>
        /// The element must already exist. Setting Value replaces all of its child nodes with the
        /// text of value.ToString(), and the method returns xml, not the changed element.
        /// </summary>
        public static XElement Set<T>(this XElement xml, string elementXpath, T value)
        {
            Arguments.EnsureNotNullOrEmpty(elementXpath,"elementXpath can not be null or empty.");
            Arguments.EnsureNotNull(value, "value");
            var e = xml.XPathSelectElement(elementXpath);
            if(e == null)
                throw new XmlException($"specified element {elementXpath} not presented. ROOT: {xml.Name.LocalName}");
            e.Value = value.ToString();
            return xml;
        }

        /// <summary>
        /// A new attribute is given value itself, which SetAttributeValue formats by its own XML
        /// rules so that true becomes "true", while an existing attribute gets value.ToString(),
        /// which gives "True".
        /// </summary>
        public static XElement SetAttr<T>(this XElement xml, string attributeName, T value)
        {
            Arguments.EnsureNotNullOrEmpty(attributeName,"attributeName can not be null or empty.");
            Arguments.EnsureNotNull(value, "value");
            var attr = xml.Attribute(attributeName);
            if (attr == null)
                xml.SetAttributeValue(attributeName, value);
            else attr.Value = value.ToString();
            return xml;
        }

        /// <summary>
        /// Find uses the local name as a relative XPath, so the first child with that name is
        /// removed. The new node is appended last, so a replaced element moves to the end of the
        /// children.
        /// </summary>
        public static void AddOrReplaceElement(
            this XElement xml, XElement node)
        {
            var name = node.Name.LocalName;
            var existing = xml.Find(name);
            if(existing != null)
                existing.Remove();
            xml.Add(node);
        }

        /// <summary>
        /// Element looks only at direct children by XName. The first match gets value.ToString(),
        /// or else a new child is appended with it; xml is returned.
        /// </summary>
        public static XElement AddOrUpdate<T>(this XElement xml, string elementName, T value)
        {
            Arguments.EnsureNotNullOrEmpty(elementName,"elementName can not be null or empty.");
            var e = xml.Element(elementName);
            if (e == null)
            {
                xml.Add(new XElement(elementName, value.ToString()));
            }
            else e.Value = value.ToString();
            return xml;
        }

        /// <summary>
        /// Unlike AddOrUpdate, this returns the child element rather than xml, so calls can walk
        /// down a path, as in xml.GetOrAdd("a").GetOrAdd("b").
        /// </summary>
        public static XElement GetOrAdd(this XElement xml, string elementName)
        {
            Arguments.EnsureNotNullOrEmpty(elementName, "elementName can not be null or empty.");
            var e = xml.Element(elementName);
            if (e == null)
            {
                e = new XElement(elementName);
                xml.Add(e);
            }
            return e;
        }

        /// <summary>
        /// Both paths store value.ToString(), so a bool is written as "True" either way.
        /// </summary>
        public static XElement AddOrUpdateAttr<T>(this XElement xml, string attributeName, T value)
        {
            Arguments.EnsureNotNullOrEmpty(attributeName, "attributeName can not be null or empty.");
            var attr = xml.Attribute(attributeName);
            if (attr != null)
                attr.Value = value.ToString();
            else
                xml.SetAttributeValue(attributeName, value.ToString());
            return xml;
        }

        /// <summary>
        /// Only FormatException becomes an XmlException; others, such as OverflowException for
        /// "300" read as byte, propagate unchanged. Callers first check that T has a converter, so
        /// the dictionary lookup does not fail.
        /// </summary>
        private static T ConvertTo<T>(string xpath, string value)
        {
            try
            {
                return (T)Converters[typeof(T)].Convert(value);
            }
            catch (FormatException fex)
            {
                throw new XmlException($"converting  value: {value} of element {xpath} to type {typeof(T).Name} failed.", fex);
            }
        }

        /// <summary>
        /// Round-trips through text. XElement.ToString emits no XML declaration, so the first child
        /// of the new XmlDocument is the element, now as a System.Xml DOM node.
        /// </summary>
        public static XmlElement ToXmlElement(this XElement xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml.ToString());
            return (XmlElement) doc.FirstChild;
        }

        public static XNode CreateFromXPath(this XElement xml, string xpath)
        {
            var existed = xml.Find(xpath);
            if (existed != null)
                return existed;
            var root = xml;
            var expressions = xpath.Split('/');
            var subXpath = string.Empty;
            foreach (var e in expressions)
            {
                // The first step yields "a", a path relative to xml rather than to the document
                // root.
                subXpath += (subXpath.Length == 0 ? string.Empty : "/") + e;
                existed = xml.Find(subXpath);
                if (existed != null)
                {
                    root = existed;
                    continue;
                }
                if (e.Contains("["))
                {
                    var start = e.IndexOf("[");
                    var end = e.IndexOf("]");
                    var elementName = e.Substring(0, start);
                    // For the step "item[@id='3']", start and end bracket "[@id='3'". Stripping
                    // the brackets and @ gives "id='3'", which splits into name "id" and value
                    // "'3'", and the value is unquoted below to "3".
                    var attribute = e.Substring(start, end - start).Replace("[","").Replace("]","").Replace("@","").Split('=');
                    var attrValue = attribute[1];
                    if (attrValue.StartsWith("'") && attrValue.EndsWith("'"))
                        attrValue = attrValue.Substring(1, attrValue.Length - 2);
                    else if(attrValue.StartsWith("\"") && attrValue.EndsWith("\""))
                        attrValue = attrValue.Substring(1, attrValue.Length - 2);
                    var newElem = new XElement(elementName, new XAttribute(attribute[0], attrValue));
                    // root moves to the new element, so later steps are added inside it.
                    root.Add(newElem);
                    root = newElem;
                }
                else
                {
                    var newElem = new XElement(e);
                    root.Add(newElem);
                    root = newElem;
                }
            }
            return root;
        }
    }
}
