/*
 * Local precedent changes are saved, added to a list one at a time or in bulk, found by base
 * precedent id, and cycled through a change queue whose failures go to a poison queue.
 */
using System.Collections.Generic;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ILocalPrecedentChangeRepository : IRepository
    {
        void Save(LocalPrecedentChange localPrecedentChange);
        void AddToList(LocalPrecedentChange localPrecedentChange);

        void AddToList(List<LocalPrecedentChange> localPrecedentChanges);

        LocalPrecedentChange GetFromChangeQueue();

        void RemoveFromChangeQueue(LocalPrecedentChange localPrecedentChange);
        void MoveToPoisonQueue(LocalPrecedentChange localPrecedentChange);
        LocalPrecedentChange Find(string basePrecedentId);
        /// <summary>
        /// Fires the notification apart from AddToList, so the caller chooses when to notify.
        /// </summary>
        void FireChangeNotification(LocalPrecedentChange localPrecedentChange);
    }
}
