/*
 * Documents that are saved and found by Guid, with a change queue whose items are removed or moved
 * to a poison queue.
 */
using System;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IDocumentRepository : IRepository
    {
        void Save(Model.Document doc);
        Model.Document Find(Guid docGuid);
        Model.Document GetFromChangeQueue();
        void RemoveFromChangeQueue(Model.Document doc);
        void MoveToPoisonQueue(Model.Document doc);
    }
}
