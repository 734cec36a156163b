/*
 * Base for receivers that resolve which instances a message goes to. Subclasses supply
 * LoadInstancesAsync, and GetInstancesAsync calls it once, keeps the materialised list and returns
 * it on later calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Leap.SyncMessage.Common.Models
{
    public abstract class MessageReceiver
    {
        protected abstract Task<IEnumerable<Guid>> LoadInstancesAsync();

        protected MessageReceiver()
        {
        }

        protected MessageReceiver(Guid firmId)
        {
            FirmId = firmId;
        }

        public Guid FirmId { get; }

        public async Task<IReadOnlyList<Guid>> GetInstancesAsync()
        {
            // An empty list is still non-null, so it is cached too and the load is not repeated.
            if (Instances != null)
            {
                return Instances;
            }

            // ToList copies the loaded sequence once; a null result from the loader throws here.
            var instances = (await LoadInstancesAsync()).ToList();
            Instances = instances;

            return instances;
        }

        private List<Guid> Instances { get; set; }
    }
}
