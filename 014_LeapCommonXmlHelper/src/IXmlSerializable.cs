/*
 * Lets an object fill itself from an XElement, or write itself out under a given root name.
 */
using System.Xml.Linq;

namespace Leap.Common.XmlHelper
{
    public interface IXmlSerializable
    {
        void FromXml(XElement xml);
        XElement ToXml(string rootName);
    }
}
