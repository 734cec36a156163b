using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Linq;

namespace ElriZa.Content.Interop
{
    /// <summary>
    /// Rewrites old-style data bindings on a document's content controls so that each one points
    /// into the document fields custom XML part.
    /// </summary>
    public class LegacyAlbeRelConverter
    {
        /// <summary>
        /// Namespace declaration passed to SetMapping. It is the only prefix mapping the new XPath
        /// gets.
        /// </summary>
        private string DOCUMENT_FIELDS_PREFIX = "xmlns:ns0='http://TalveRexumentFields.com'";

        /// <summary>
        /// Converts fields on the supplied word document to use new custom binding.
        /// </summary>
        ///
        /// <param name="wordDocument">Word document to update fields for.</param>
        public void FixLegacyAlbeRels(Document wordDocument)
        {
            // The custom part is fetched once, before the loop, and shared by every control that
            // is rebound.
            var contentControls = ContentControlUtils.GetAllContentControls(wordDocument);

            var customXmlPartService = new CustomXmlPartService();

            Microsoft.Office.Core.CustomXMLPart documentFieldsCustomPart = customXmlPartService.GetDocumentFieldsCustomPart(wordDocument);

            foreach (ContentControl cc in contentControls)
            {
                // Only controls whose XPath starts with the legacy root and that carry a tag are
                // touched. The tag is needed because the new XPath is built from its Id.
                if (IsLegacyAlbeRel(cc.XMLMapping.XPath) && !string.IsNullOrEmpty(cc.Tag))
                {
                    try
                    {
                        // A tag that is not valid JSON throws here. The catch below then skips
                        // that control and the loop goes on to the next one.
                        var tag = JObject.Parse(cc.Tag);
                        string xPath = string.Empty;

                        // The tag is written before the mapping. If SetMapping throws, the control
                        // keeps the new tag but not the new binding.
                        cc.Tag = FixTag(tag, out xPath).ToString(Formatting.None);
                        cc.XMLMapping.SetMapping(xPath, DOCUMENT_FIELDS_PREFIX, documentFieldsCustomPart);
                    }
                    catch
                    {
                        //No-op
                    }
                }
            }
        }

        private bool IsLegacyAlbeRel(string xpath)
        {
            if (string.IsNullOrEmpty(xpath))
            {
                return false;
            }

            // A case-sensitive prefix match on the first AlbeRels element.
            return xpath.StartsWith("/ns0:AlbeRels[1]");
        }

        /// <summary>
        /// Changes the content controls tag to use the xPath match custom binding.
        /// </summary>
        private JObject FixTag(JObject tag, out string xPath)
        {
            // Stays empty when the tag has no usable Id.
            xPath = string.Empty;

            string jsPath = ReadJObjectProperty(tag, "Id");

            if (jsPath != string.Empty)
            {
                // For example, an Id of "12" gives "//AlbeRel-12".
                xPath = "//AlbeRel-" + jsPath;

                // Returns the same JObject, edited in place rather than copied.
                return WriteJObjectProperty(tag, "xPath", xPath);
            }

            return tag;
        }

        private string ReadJObjectProperty(JObject tag, string propertyName)
        {
            // SingleOrDefault throws if the name appears more than once. FixLegacyAlbeRels
            // swallows that exception.
            var property = tag.Properties().SingleOrDefault(p => p.Name == propertyName);

            if (property?.Value != null)
            {
                return property.Value.ToString();
            }

            // An empty string stands for both a missing property and a null value.
            return string.Empty;
        }

        private JObject WriteJObjectProperty(JObject tag, string propertyName, string value)
        {
            var property = tag.Properties().SingleOrDefault(p => p.Name == propertyName);

            // Only overwrites an existing property with a non-null value. It never adds a new one.
            if (property?.Value != null)
            {
                property.Value = value;
            }

            return tag;
        }
    }
}
