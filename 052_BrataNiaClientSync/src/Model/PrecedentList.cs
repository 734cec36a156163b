/*
 * Holds the precedents of one profile, keyed by the root's ProfileId attribute, and passes that id
 * to every entry it creates. Entries are replaced by PrecedentId, and the list is saved
 * exclusively after its timestamp attribute is updated.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class PrecedentList : KeyedLeapData<string>
    {
        public PrecedentList(XElement precedentListXml)
            : base(precedentListXml)
        { }

        /// <summary>
        /// Rebuilt on each access, with each entry given the current ProfileId.
        /// </summary>
        public List<PrecedentListEntry> PrecedentListEntries => XmlHelper.FindMany(Data, "Precedent").Select(record => new PrecedentListEntry(record, ProfileId)).ToList();

        public string ProfileId => GetKey();

        public override string GetKey()
        {
            return XmlHelper.GetAttr<string>(Data, "ProfileId");
        }

        public void AddOrReplaceEntry(PrecedentListEntry entry)
        {
            // The id is inserted in quotes, so the query compares it as a string.
            var e = XmlHelper.Find(Data, "Precedent[PrecedentId='" + entry.GetKey() + "']");
            if (e != null)
                e.Remove();
            // The add follows the removal, so the list ends up holding only the new copy, placed
            // at the end.
            Data.Add(entry.Data);
        }

        public bool Save(string file)
        {
            XmlHelper.SetAttr(Data, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            // Returns ExclusiveSave's result. The timestamp is set on Data before the save runs.
            return XmlFile.ExclusiveSave(Data, file);
        }
    }
}
