/*
 * Holds staff entries, replaces them by StaffId, and saves the list after updating its timestamp
 * attribute.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class StaffList : LeapData
    {
        public StaffList(XElement staffXml) : base(staffXml) { }

        public List<StaffListEntry> StaffListEntries => XmlHelper.FindMany(Data, "Staff").Select(record => new StaffListEntry(record)).ToList();

        public void AddOrReplace(StaffListEntry entry)
        {
            // Every Staff element with a matching StaffId is removed, so duplicates collapse into
            // the one new entry. Each StaffId must parse as a Guid for the filter to run.
            Data.FindMany("Staff").Where(s => s.Get<System.Guid>("StaffId") == entry.StaffId).Remove();
            Data.Add(entry.Data);
        }

        public bool Save(string file)
        {
            XmlHelper.SetAttr(Data, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            return XmlFile.ExclusiveSave(Data, file);
        }

    }
}
