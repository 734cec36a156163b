/*
 * Wraps a change list whose key is the root's PrecedentId attribute rather than a child element.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class PrecedentChangeHistoryList : KeyedLeapData<string>
    {
        public PrecedentChangeHistoryList(XElement changeListXml)
            : base(changeListXml)
        { }

        public override string GetKey() { return XmlHelper.GetAttr<string>(Data, "PrecedentId"); }
    }
}
