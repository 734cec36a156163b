/*
 * Maintains the matter list: adds matters with their cards, saves or merges a whole list, saves
 * single entries with or without a change notification, and bulk-updates statuses, access lists
 * and descriptions. MatterStatus here is an alias for the request-side
 * Leap.SyncMessage.Common.Requests type.
 */
using MatterStatus = Leap.SyncMessage.Common.Requests.MatterStatus;
using System.Collections.Generic;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IMatterListRepository : IRepository
    {
        void AddToMatterList(MatterWithCards matterCards);
        void SaveMatterListEntry(MatterListEntry entry);
        void SaveMatterListEntryAndFireChangeNotification(MatterListEntry entry);
        void SaveMatterList(MatterList matterList);
        void MergeMatterList(MatterList matterList);
        /// <summary>
        /// Takes a CardListEntry, so matter descriptions are refreshed from card data.
        /// </summary>
        void UpdateMatterDescription(CardListEntry cardListEntry);
        void UpdateMattersStatuses(List<MatterStatus> matterStatusList);
        void UpdateMattersAcl(List<MatterAcl> matterAclList);
        void AddToAllMatterList(List<MatterListEntry> entries);
    }
}
