/*
 * Starts each instance with an empty LEAPCustomParts root element and an empty id list.
 */
using System.Collections.Generic;
using System.Xml.Linq;

namespace OpenXmlUpdate
{
    public class CustomXmlPartData
    {
        public XElement LEAPCustomPartContent = XElement.Parse("<LEAPCustomParts></LEAPCustomParts>");
        public List<string> LEAPCustomPartIds = new List<string>();
    }
}
