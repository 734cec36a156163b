/*
 * Base for messages to a set of instances given by the caller. The sequence is passed straight to
 * InstanceMessageReceiver with FirmId.
 */
using System;
using System.Collections.Generic;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageToInstancesRequest : PostMessageRequest
    {
        public IEnumerable<Guid> Instances { get; set; }

        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            return new InstanceMessageReceiver(FirmId, Instances);
        }

        public override void Validate()
        {
            base.Validate();
            
            // Only null fails here; an empty sequence passes validation.
            if (Instances == null)
                throw new BadDataException("Instances must not be null.");
        }
    }
}
