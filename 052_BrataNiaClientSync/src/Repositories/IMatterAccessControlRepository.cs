/*
 * Replaces matter access-control entries, given either a whole MatterList or a plain list of its
 * entries.
 */
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IMatterAccessControlRepository : IRepository
    {
        void ReplaceMatterAccessControlListEntries(Model.MatterList matterList);
        void ReplaceMatterAccessControlListEntries(List<Model.MatterListEntry> matterListEntries);
    }
}
