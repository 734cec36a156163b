/*
 * Wraps table info XML keyed by TableId. Name and DocName fall back to an empty string when
 * GetOptional returns null, so neither ever returns null.
 */
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Info : KeyedLeapData<string>
    {
        public Info(XElement infoXml) : base(infoXml)
        {
        }

        public string TableId { get { return Data.Get<string>("TableId");} }

        public string Name { get { return Data.GetOptional<string>("Name") ?? string.Empty; } }

        public string DocName { get { return Data.GetOptional<string>("DocName") ?? string.Empty; } }

        public override string GetKey()
        {
            return TableId;
        }
    }
}
