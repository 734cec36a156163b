/*
 * Wraps one precedent record keyed by its PrecedentId child text, which PrecedentId rereads on
 * each access.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Precedent : KeyedLeapData<string>
    {
        public Precedent(XElement precedentXml)
            : base(precedentXml)
        {
        }

        public string PrecedentId => GetKey();

        public override string GetKey() { return XmlHelper.Get<string>(Data, "PrecedentId"); }
    }
}
