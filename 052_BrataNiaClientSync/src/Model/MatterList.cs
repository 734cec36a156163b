/*
 * Serves as a base for XML-backed matter lists whose root holds Matter children identified by a
 * guid attribute. A subclass decides through CanAddOrReplace whether AddOrReplace accepts an
 * entry. AddOrReplace and Remove edit the wrapped element in place, and Save stamps a timestamp
 * attribute before writing the whole element to a file.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Helper;


namespace BrataNia.Client.Sync.Model
{
    public abstract class MatterList : LeapData
    {
        /// <summary>
        /// A new list of new wrappers is built on every get. Adding to or removing from the list
        /// leaves the XML alone, but each wrapper points at a live Matter element.
        /// </summary>
        public List<MatterListEntry> MatterListEntries
        {
            get
            {
                return XmlHelper
                    .FindMany(Data, "Matter")
                    .Select((record) => new MatterListEntry(record))
                    .ToList();
            }
        }

        public DateTime LastBuildDate
        {
            get { return XmlHelper.GetAttr<DateTime>(Data, "LastBuildDate"); }
            // The value is formatted as given, with a literal Z; its DateTime Kind is not
            // consulted.
            set { XmlHelper.AddOrUpdateAttr(Data, "LastBuildDate", value.ToString("yyyy-MM-ddTHH:mm:ssZ")); }
        }

        public abstract bool CanAddOrReplace(MatterListEntry entry);

        public string ListName { get { return XmlHelper.GetAttr<string>(Data, "ListName"); } }

        protected MatterList(XElement matterListXml) : base(matterListXml)
        {
        }

        public void AddOrReplace(MatterListEntry entry)
        {
            // A rejected entry is dropped without notice, leaving the list unchanged.
            if (!CanAddOrReplace(entry))
            {
                return;
            }

            // Removing the element that Find returns for the same guid before adding the new one
            // replaces it. The replacement goes to the end, so a replaced matter moves position.
            var existingEntryXml = XmlHelper.Find(Data, string.Format("Matter[@guid='{0}']", entry.MatterGuid));
            if (existingEntryXml != null)
            {
                existingEntryXml.Remove();
            }
            // If entry.Data already belongs to another tree, Add stores a clone, and later edits
            // made through entry do not reach this list.
            Data.Add(entry.Data);
        }

        public void Remove(Guid matterId)
        {
            var matterXml = XmlHelper.Find(Data, string.Format("Matter[@guid='{0}']", matterId));
            if (matterXml != null)
            {
                matterXml.Remove();
            }
        }

        public void Save(string file)
        {
            // The timestamp is set first so that the saved file carries it.
            XmlHelper.SetAttr(Data, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(Data, file);
        }
    }
}
