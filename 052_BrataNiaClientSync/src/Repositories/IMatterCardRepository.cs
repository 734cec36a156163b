/*
 * Replaces matter-card entries, given a whole MatterList or only a list of MatterListEntry items.
 */
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IMatterCardRepository : IRepository
    {
        void ReplaceMatterCardListEntries(Model.MatterList matterList);
        void ReplaceMatterCardListEntries(List<Model.MatterListEntry> matterListEntries);
    }
}
