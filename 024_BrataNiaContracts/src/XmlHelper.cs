/*
 * Extension methods read and write values in an XElement by XPath or attribute name, turning text
 * into typed values through a table of IStringConverter instances keyed by target type. Required
 * readers throw XmlException when the node or its value is missing, and optional readers return
 * default(T). Set and SetOrAddAttr write values back as ToString text, and ToXmlElement moves an
 * element into the XmlDocument model. The converter classes at the end fill the table, so only
 * int, long, Guid, DateTime, decimal, string and bool can be read.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Xml.XPath;
using Leap.Common.XmlHelper;

namespace BrataNia.Contracts
{
    internal static class XmlHelper
    {
        /// <summary>
        /// Lookup is by exact type. Nullable types such as int? and enums are not keys, so
        /// Get&lt;int?&gt; throws InvalidOperationException. The parsers use the current culture,
        /// so decimal and DateTime text is read by local rules.
        /// </summary>
        private static readonly IDictionary<Type, IStringConverter> Converters =
            new Dictionary<Type, IStringConverter>
            {
                {typeof(int), new StringToInt()},
                {typeof(long), new StringToInt64()},
                {typeof(Guid), new StringToGuid()},
                {typeof(DateTime), new StringToDateTime()},
                {typeof(decimal), new StringToDecimal()},
                {typeof(string), new StringToString()},
                {typeof(bool), new BooleanToString()}
            };

        /// <summary>
        /// Checks the path and the converter before it touches the XML, then reads the text of the
        /// first matching element. For &lt;r&gt;&lt;Id&gt;42&lt;/Id&gt;&lt;/r&gt;,
        /// Get&lt;int&gt;("Id") returns 42, and for &lt;r&gt;&lt;Id/&gt;&lt;/r&gt; it throws
        /// XmlException.
        /// </summary>
        public static T Get<T>(this XElement xml, string elementXpath)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
            {
                throw new ArgumentException("elementXpath can not be null or empty.");
            }
            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            }

            // The XPath is evaluated with xml as the context node; when several elements match,
            // only the first is used.
            var element = xml.XPathSelectElement(elementXpath);
            if (element == null)
            {
                throw new System.Xml.XmlException(elementXpath + " not found");
            }
            // Value joins the text of all descendants, so a container element yields its
            // children's text concatenated and fails only if all of it is empty.
            if (string.IsNullOrEmpty(element.Value))
            {
                throw new System.Xml.XmlException("value of " + elementXpath + " is null or empty.");
            }
            // Parse errors from the converter, such as FormatException or OverflowException,
            // propagate unchanged; the cast unboxes the returned object.
            return (T)Converters[typeof(T)].Convert(element.Value);
        }

        /// <summary>
        /// Reads an attribute of xml itself rather than of a descendant.
        /// </summary>
        public static T GetAttr<T>(this XElement xml, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(attributeName))
            {
                throw new ArgumentException("attributeName can not be null or empty.");
            }
            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            }

            var attr = xml.Attribute(attributeName);
            if (attr == null)
            {
                throw new System.Xml.XmlException(
                    string.Format("can not found attribute {0} of element {1} ", attributeName, xml.Name.LocalName));
            }
            // Whitespace-only text passes this check and reaches the converter: a value of " "
            // read as int throws FormatException.
            if (string.IsNullOrEmpty(attr.Value))
            {
                throw new System.Xml.XmlException(
                    string.Format("attribute {0} of element {1} value can not be empty", attributeName,
                        xml.Name.LocalName));
            }
            return (T)Converters[typeof(T)].Convert(attr.Value);
        }

        /// <summary>
        /// Unlike the other readers, this checks the converter only after locating the attribute,
        /// so a missing element or attribute is reported before an unsupported type.
        /// </summary>
        public static T GetAttr<T>(this XElement xml, string elementXPath, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(elementXPath))
            {
                throw new ArgumentException("elementXpath can not be null or empty.");
            }
            if (string.IsNullOrWhiteSpace(attributeName))
            {
                throw new ArgumentException("attributeName can not be null or empty.");
            }

            // Uses Find, which returns null on no match, so the null check below is what turns a
            // missing element into an XmlException.
            var element = xml.Find(elementXPath);
            if (element == null)
            {
                throw new System.Xml.XmlException(
                    string.Format("specified element {0} not found. Root: {1}", elementXPath, xml.Name.LocalName));
            }
            var attr = element.Attribute(attributeName);
            if (attr == null)
            {
                throw new System.Xml.XmlException(
                    string.Format("element {0} does not have attribute {1}. Root: {2}",
                        elementXPath, attributeName, xml.Name.LocalName));
            }
            if (attr.Value == string.Empty)
            {
                throw new System.Xml.XmlException(
                    string.Format("attribute {0} 's value is empty", attributeName));
            }
            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            }

            return (T)Converters[typeof(T)].Convert(attr.Value);
        }

        /// <summary>
        /// Returns default(T) when the element is missing or its text is empty: 0 for int, null for
        /// string, Guid.Empty for Guid. Text that is present but cannot be parsed still throws from
        /// the converter.
        /// </summary>
        public static T GetOptional<T>(this XElement xml, string elementXpath)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
            {
                throw new ArgumentException("elementXpath can not be null or empty.");
            }
            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            }

            var element = xml.XPathSelectElement(elementXpath);
            if (element == null || element.Value == string.Empty)
            {
                return default(T);
            }
            return (T)Converters[typeof(T)].Convert(element.Value);
        }

        /// <summary>
        /// Attribute counterpart of GetOptional: a missing or empty attribute gives default(T), for
        /// example false for bool.
        /// </summary>
        public static T GetAttrOptional<T>(this XElement xml, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(attributeName))
            {
                throw new ArgumentException("elementXpath can not be null or empty.");
            }
            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not reigstered.");
            }

            var attr = xml.Attribute(attributeName);
            if (attr == null || attr.Value == string.Empty)
            {
                return default(T);
            }
            return (T)Converters[typeof(T)].Convert(attr.Value);
        }

        /// <summary>
        /// Returns null instead of throwing when nothing matches; only the path argument is
        /// validated.
        /// </summary>
        public static XElement Find(this XElement xml, string elementXpath)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
            {
                throw new ArgumentException("elementXPath can not be null or empty.");
            }

            return xml.XPathSelectElement(elementXpath);
        }

        /// <summary>
        /// Throws XmlException when the element or the attribute is missing. An attribute whose
        /// value is empty is returned as it is.
        /// </summary>
        public static XAttribute FindAttr(this XElement xml, string elementXpath, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
            {
                throw new ArgumentException("elementXpath can not be null or empty.");
            }
            if (string.IsNullOrWhiteSpace(attributeName))
            {
                throw new ArgumentException("attributeName can not be null or empty.");
            }

            var element = xml.XPathSelectElement(elementXpath);
            if (element == null)
            {
                throw new System.Xml.XmlException(
                    string.Format("specified element {0} not found. Root: {1}", elementXpath, xml.Name.LocalName));
            }
            var attr = element.Attribute(attributeName);
            if (attr == null)
            {
                throw new System.Xml.XmlException(
                    string.Format("element {0} does not have an attribute {1}. Root:{2}",
                        elementXpath, attributeName, xml.Name.LocalName));
            }
            return attr;
        }

        /// <summary>
        /// Returns every matching element; no match yields an empty sequence rather than null.
        /// </summary>
        public static IEnumerable<XElement> FindMany(this XElement xml, string elementXpath)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
            {
                throw new ArgumentException("elementXPath can not be null or empty.");
            }

            return xml.XPathSelectElements(elementXpath);
        }

        /// <summary>
        /// The element must already exist, since Set never creates it. Assigning Value replaces all
        /// the element's content, child elements included, with one text node.
        /// </summary>
        public static void Set<T>(this XElement xml, string elementXpath, T value)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
            {
                throw new ArgumentException("elementXpath can not be null or empty.");
            }

            var element = xml.XPathSelectElement(elementXpath);
            if (element == null)
            {
                throw new System.Xml.XmlException(
                    string.Format("specified element {0} not presented. ROOT: {1}", elementXpath, xml.Name.LocalName));
            }
            element.Value = value.ToString();
        }

        /// <summary>
        /// An existing attribute has its value replaced, and a missing one is created through
        /// SetAttributeValue; a null value in that branch adds nothing.
        /// </summary>
        public static void SetOrAddAttr<T>(this XElement xml, string attributeName, T value)
        {
            if (string.IsNullOrWhiteSpace(attributeName))
            {
                throw new ArgumentException("attributeName can not be null or emtpy.");
            }

            var attr = xml.Attribute(attributeName);
            if (attr != null)
            {
                attr.Value = value.ToString();
            }
            else
            {
                xml.SetAttributeValue(attributeName, value == null ? null : value.ToString());
            }
        }

        /// <summary>
        /// Round-trips through text: the element is written out and parsed again into a new
        /// XmlDocument. XElement.ToString emits no XML declaration, so FirstChild is the root
        /// element.
        /// </summary>
        public static System.Xml.XmlElement ToXmlElement(this XElement xml)
        {
            var doc = new System.Xml.XmlDocument();
            doc.LoadXml(xml.ToString());
            return (System.Xml.XmlElement)doc.FirstChild;
        }
    }

    #region protected classes

    /// <summary>
    /// Each converter accepts only its own type in CanConvertTo and parses with the framework's
    /// parser. bool.Parse ignores case and surrounding whitespace, but "1" throws FormatException.
    /// </summary>
    internal class BooleanToString : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(bool);
        }

        public object Convert(string s)
        {
            return bool.Parse(s);
        }
    }

    /// <summary>
    /// Returns the text unchanged; the readers never pass empty text here because they handle that
    /// case first.
    /// </summary>
    internal class StringToString : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(string);
        }

        public object Convert(string s)
        {
            return s;
        }
    }

    internal class StringToInt : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(int);
        }

        public object Convert(string s)
        {
            return int.Parse(s);
        }
    }

    internal class StringToInt64 : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(long);
        }

        public object Convert(string s)
        {
            return long.Parse(s);
        }
    }

    internal class StringToDateTime : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(DateTime);
        }

        /// <summary>
        /// DateTime.Parse follows the current culture, so "03/04/2020" can mean March or April
        /// depending on the machine.
        /// </summary>
        public object Convert(string s)
        {
            return DateTime.Parse(s);
        }
    }

    internal class StringToDecimal : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(decimal);
        }

        public object Convert(string s)
        {
            return decimal.Parse(s);
        }
    }

    internal class StringToGuid : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(Guid);
        }

        /// <summary>
        /// The Guid constructor accepts several layouts, such as with or without hyphens or braces;
        /// any other text throws FormatException.
        /// </summary>
        public object Convert(string s)
        {
            return new Guid(s);
        }
    }

    #endregion
}
