/*
 * Tasks: list all of them, save, enqueue, and run the change queue through to removal or
 * poisoning.
 */
using System.Collections.Generic;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ITaskRepository : IRepository
    {
        IEnumerable<Task> GetTasks();
        Task GetFromChangeQueue();
        void RemoveFromChangeQueue(Task task);
        void MoveToPoisonQueue(Task task);
        void Save(Task task);
        void Enqueue(Task task);
    }
}
