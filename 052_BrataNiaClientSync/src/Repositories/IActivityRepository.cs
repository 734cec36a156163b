/*
 * Activity change queue handled as lists of strings: read a batch, remove the handled items, or
 * move failing ones to a poison queue.
 */
using System.Collections.Generic;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IActivityRepository : IRepository
    {
        List<string> GetFromChangeQueue();
        void RemoveFromChangeQueue(List<string> activities);
        void MoveToPoisonQueue(List<string> activities);
    }
}
