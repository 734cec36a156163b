/*
 * User-defined task lists are saved with an optional NordeDor notification, and queue removal and
 * poisoning go by Guid.
 */
using System;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ITaskTemplateRepository : IRepository
    {
        void Save(UserDefinedTaskList taskList, bool notifyNordeDor = true);
        UserDefinedTaskList GetFromChangeQueue();
        void RemoveFromChangeQueue(Guid id);
        void MoveToPoisonQueue(Guid id);
    }
}
