/*
 * Holds table list entries inside one XML element and saves the element to a file with a fresh
 * timestamp.
 */
using System.Xml.Linq;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class TableList : LeapData
    {
        public TableList(XElement tableListXml) : base(tableListXml)
        {
        }

        public void AddEntry(TableListEntry entry)
        {
            Arguments.EnsureNotNull(entry, "entry");

            // Any entry with the same TableId is removed before the new one is added, so each
            // table has at most one entry; the new entry goes to the end.
            XElement existingEntry = XmlHelper.Find(Data, $"Table[TableId='{entry.GetKey()}']");

            if (existingEntry != null)
            {
                existingEntry.Remove();
            }

            Data.Add(entry.Data);
        }

        public bool Save(string file)
        {
            // The timestamp attribute is set to the current UTC ticks before each save, and the
            // result of the exclusive save is returned.
            XmlHelper.SetAttr(Data, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            return XmlFile.ExclusiveSave(Data, file);
        }
    }
}
