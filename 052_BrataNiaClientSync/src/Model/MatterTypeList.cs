/*
 * Holds MatterType records under one root and exposes them as MatterTypeListEntry wrappers.
 * AddOrReplace drops the stored record with the same id before appending the new one.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class MatterTypeList : LeapData
    {
        #region Constructors

        public MatterTypeList(XElement matterTypeListXml)
            : base(matterTypeListXml)
        {
        }

        #endregion

        /// <summary>
        /// Builds new wrappers on each access, so the returned list is a snapshot and adding to it
        /// does not change Data.
        /// </summary>
        public List<MatterTypeListEntry> MatterTypeListEntries => XmlHelper.FindMany(Data, "MatterType").Select(record => new MatterTypeListEntry(record)).ToList();

        public void AddOrReplace(MatterTypeListEntry entry)
        {
            // Find yields a single element, so at most one earlier record with this id is removed
            // per call.
            var m = XmlHelper.Find(Data, $"MatterType[MatterTypeId=\"{entry.MatterTypeId}\"]");
            m?.Remove();

            Data.Add(entry.Data);
        }
    }
}
