/*
 * Wraps one table list entry element, keyed by the text of its TableId child, which TableList uses
 * to replace duplicates.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class TableListEntry : KeyedLeapData<string>
    {
        public TableListEntry(XElement entryXml) : base(entryXml)
        {
        }

        public override string GetKey()
        {
            return XmlHelper.Get<string>(Data, "TableId");
        }
    }
}
