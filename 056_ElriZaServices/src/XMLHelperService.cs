/*
 * Builds XElement trees from lists and dictionaries by reflection. Each list item becomes an
 * element whose children are its property values, and a non-empty string dictionary becomes a
 * nested element with one child per key.
 */
using ElriZa.Services.Contracts;
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Xml.Linq;

namespace ElriZa.Services
{
    public class XMLHelperService : IXMLHelperService
    {
        private readonly Logging.ILogger _logger;

        public XMLHelperService()
        {
            _logger = Logging.LoggerFactory.Create<XMLHelperService>();
        }
        public XElement ConvertListToXElement<T>(List<T>? list, string rootElementName, string elementName)
        {
            var root = new XElement(rootElementName);

            try
            {
                // A null list throws here; the catch logs it and the empty root is returned.
                foreach (var item in list)
                {
                    var element = new XElement(elementName);

                    foreach (var property in typeof(T).GetProperties())
                    {
                        var value = property.GetValue(item);
                        // An empty dictionary goes to the else branch like any other value.
                        if (value is Dictionary<string, string> dictionary && dictionary.Count > 0)
                        {
                            var dictionaryElement = ConvertDictionaryToXElement(property.Name, dictionary);
                            element.Add(dictionaryElement);
                        }
                        else
                        {
                            element.Add(new XElement(property.Name, value));
                        }
                    }

                    root.Add(element);
                }

                // Re-parsing the unformatted text yields a fresh tree. If any step throws, the
                // partly built root is returned without this step.
                root = NormalizeXml(root);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return root;
        }

        public XElement ConvertDictionaryToXElement(string rootElementName,Dictionary<string,string> dictionary)
        {
            var root = new XElement(rootElementName);

            foreach (var item in dictionary)
            {
                // Keys become element names, so a key that is not a valid XML name throws, and
                // nothing here catches it.
                root.Add(new XElement(item.Key, item.Value));
            }
            return root;
        }

        private XElement NormalizeXml(XElement element)
        {
            return XElement.Parse(element.ToString(SaveOptions.DisableFormatting));
        }
    }
}
