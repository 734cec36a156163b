/*
 * Deletes an instance identified by Guid; this interface does not extend IRepository.
 */
using System;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IInstanceRepository
    {
        void DeleteInstance(Guid instanceId);
    }
}
