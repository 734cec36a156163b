/*
 * Holds person list entries keyed by their guid attribute, supports replacing and finding them by
 * that guid, and writes the list to a file. Flush and Save both stamp a local build time and a UTC
 * timestamp attribute on the root before saving it exclusively.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class PersonList : UserData
    {
        public PersonList(XElement personsXml)
            : base(personsXml)
        {
        }

        /// <summary>
        /// Rebuilt on each access, so the list is a snapshot of Data.
        /// </summary>
        public List<PersonListEntry> PersonListEntries => XmlHelper.FindMany(Data, "Person").Select(record => new PersonListEntry(record)).ToList();

        public void AddOrReplace(PersonListEntry entry)
        {
            // Matches on the guid attribute in the same Guid text form that FromPerson writes, so
            // a replacement finds the earlier copy of the same person.
            var existing = XmlHelper.Find(Data, $"Person[@guid='{entry.PersonGuid}']");
            existing?.Remove();
            Data.Add(entry.Data);
        }

        public PersonListEntry Find(System.Guid personGuid)
        {
            // Returns null when no entry has that guid.
            var existing = XmlHelper.Find(Data, $"Person[@guid='{personGuid}']");
            return existing == null ? null : new PersonListEntry(existing);
        }

        #region String Members

        public void Flush(string file)
        {
            // Stored as local time formatted with the u pattern.
            XmlHelper.SetAttr(Data, "lastBuildData", System.DateTime.Now.ToString("u"));

            XmlHelper.SetAttr(Data, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(Data, file);
        }

        public void Save(string file)
        {
            XmlHelper.SetAttr(Data, "lastBuildData", System.DateTime.Now.ToString("u"));

            XmlHelper.SetAttr(Data, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());

            XmlFile.ExclusiveSave(Data, file);
        }

        #endregion
    }
}
