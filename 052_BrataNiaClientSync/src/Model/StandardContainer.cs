/*
 * Wraps a standard container XML element keyed by its PrecedentId child, which PrecedentId exposes
 * and which is read from the XML on every access.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class StandardContainer : KeyedLeapData<string>
    {
        public StandardContainer(XElement standardContainerXml) : base(standardContainerXml)
        {
        }

        public string PrecedentId => GetKey();

        public override string GetKey()
        {
            return XmlHelper.Get<string>(Data, "PrecedentId");
        }
    }
}
