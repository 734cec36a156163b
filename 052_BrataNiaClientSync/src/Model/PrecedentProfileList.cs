/*
 * Keeps precedent profiles under one root and replaces or removes them by PrecedentProfileId.
 * Before saving, it stamps the root with a fresh UTC timestamp attribute.
 */
using System.Collections.Generic;
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Model
{
    public class PrecedentProfileList : LeapData
    {
        public PrecedentProfileList(XElement precedentProfileListXml)
            : base(precedentProfileListXml)
        {
        }

        public void AddOrReplace(PrecedentProfile precedentProfile)
        {
            // The earlier copy is removed before the new one is added, so the profile is appended
            // at the end of the list.
            var m = XmlHelper.Find(Data, $"PrecedentProfile[PrecedentProfileId=\"{precedentProfile.PrecedentProfileId}\"]");
            m?.Remove();

            Data.Add(precedentProfile.Data);
        }

        /// <summary>
        /// Does nothing when no profile has this id.
        /// </summary>
        public void Remove(string precedentProfileId)
        {
            var m = XmlHelper.Find(Data, $"PrecedentProfile[PrecedentProfileId=\"{precedentProfileId}\"]");
            m?.Remove();
        }

        #region string Members

        public bool Save(string file)
        {
            XmlHelper.SetAttr(Data, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            // Returns the result of ExclusiveSave.
            return XmlFile.ExclusiveSave(Data, file);
        }

        #endregion
    }
}
