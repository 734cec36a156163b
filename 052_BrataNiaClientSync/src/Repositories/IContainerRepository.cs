/*
 * Containers and standard containers, saved with notifyNordeDor defaulting to true, plus a change
 * queue that removes by object and poisons by Guid.
 */
using System;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IContainerRepository : IRepository
    {
        void Save(Model.Container container, bool notifyNordeDor = true);
        Model.Container GetFromChangeQueue();
        void RemoveFromChangeQueue(Model.Container container);
        void SaveStandardContainer(Model.StandardContainer standardContainer, bool notifyNordeDor = true);
        void MoveToPoisonQueue(Guid containerId);
    }
}
