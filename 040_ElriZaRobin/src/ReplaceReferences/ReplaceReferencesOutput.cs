/*
 * Result object carrying replacement XML as an XElement.
 */
using System.Xml.Linq;

namespace ElriZa.Robin.ReplaceReferences
{
    public class ReplaceReferencesOutput
    {
        public XElement ReplacementXml { get; set; }
    }
}
