/*
 * Custom precedents and their list: save a precedent, save list entries one at a time or in bulk,
 * add to the list by Guid, and drive the change queue, where poisoning goes by Guid.
 */
using System;
using System.Collections.Generic;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ICustomPrecedentRepository : IRepository
    {
        void SaveCustomPrecedent(CustomPrecedent customPrecedent);

        void SaveToList(CustomPrecedentListEntry entry);

        void SaveToList(List<CustomPrecedentListEntry> entries);

        /// <summary>
        /// Fires the change notification for one entry as a step separate from SaveToList.
        /// </summary>
        void FireChangeNotification(CustomPrecedentListEntry entry);

        CustomPrecedent GetFromChangeQueue();

        void RemoveFromChangeQueue(CustomPrecedent customPrecedent);
        void MoveToPoisonQueue(Guid customPrecedentId);
        void AddToList(Guid customPrecedentGuid);
        void SaveCustomPrecedentList(CustomPrecedentList customPrecedentList);
    }
}
