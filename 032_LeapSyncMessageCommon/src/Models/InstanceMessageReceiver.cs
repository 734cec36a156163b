/*
 * Receiver over a fixed, caller-supplied set of instance ids, with no lookup behind it.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Models
{
    internal class InstanceMessageReceiver : MessageReceiver
    {
        private readonly IEnumerable<Guid> _instances;

        public InstanceMessageReceiver(Guid firmId, IEnumerable<Guid> instances) : base(firmId)
        {
            _instances = instances;
        }

        /// <summary>
        /// The stored sequence is returned as is; the base class then copies it with ToList, which
        /// throws if it is null.
        /// </summary>
        protected override Task<IEnumerable<Guid>> LoadInstancesAsync()
        {
            return Task.FromResult(_instances);
        }
    }
}
