/*
 * Provides a matter list that accepts every entry. Construction stamps the wrapped XML with the
 * current local time and a fixed list name. Lookups query the Matter children either by guid
 * attribute or by a card reference.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class AllMatterList : MatterList
    {
        public AllMatterList(XElement matterListXml) : base(matterListXml)
        {
            // The base constructor has already run, so these attributes are written onto the same
            // element that Data wraps.
            matterListXml
                .AddOrUpdateAttr("LastBuildDate", DateTime.Now.ToString("u"))
                .AddOrUpdateAttr("ListName", "All Matters");
        }

        public override bool CanAddOrReplace(MatterListEntry entry)
        {
            return true;
        }

        public MatterListEntry Find(Guid matterGuid)
        {
            // The guid is formatted in its default hyphenated form, so only attributes stored in
            // that form match. The result goes to FromXml even when the query finds nothing.
            return MatterListEntry.FromXml(Data.Find(string.Format("Matter[@guid='{0}']", matterGuid)));
        }

        public IEnumerable<XElement> FindByClientCard(Guid cardGuid)
        {
            // The table id 3 is fixed in the query. ToList runs the search once here, so callers
            // get a stable snapshot of the matching Matter elements.
            return Data.FindMany(string.Format("Matter[Cards/Card[RecordId=\"{0}\" and TableId=\"{1}\"]]", cardGuid, 3)).ToList();
        }
    }
}
