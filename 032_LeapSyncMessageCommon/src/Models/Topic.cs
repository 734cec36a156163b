/*
 * Base for firm-scoped topics identified by an id. Each subclass sets the protected finder in its
 * constructor and uses it to list the subscribed instances.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Models
{
    public abstract class Topic
    {
        public abstract Guid Id { get; }
        public abstract Guid FirmGuid { get; }
        protected ITopicSubscriberFinder TopicSubscriberFinder;
        public abstract Task<IEnumerable<Guid>> SubscribedInstancesAsync();
    }
}
