using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Leap.SyncMessage.Common.Services
{
    /// <summary>
    /// Finds the installed copies (instances) that a message goes to.
    /// </summary>
    public interface ITopicSubscriberFinder
    {
        Task<IEnumerable<Guid>> GetFirmActiveInstancesAsync(Guid firmId);
        Task<IEnumerable<Guid>> GetUserInstancesAsync(Guid firmId, Guid userId);
        Task<IEnumerable<Guid>> GetClientMachineInstancesAsync(Guid firmId, string clientMachineName);
        Task<IEnumerable<Guid>> GetInstancesSubscribedToTheMatterAsync(Guid firmId, Guid matterId);
        Task<IEnumerable<Guid>> GetInstancesSubscribedToTheCardAsync(Guid firmId, Guid cardId);
        Task<IEnumerable<Guid>> GetInstancesSubscribedToThePersonAsync(Guid firmId, Guid personId);
    }
}
