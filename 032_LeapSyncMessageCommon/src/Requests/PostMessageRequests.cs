/*
 * Bundles several message requests under one URL. Validate checks each in the order Requests
 * yields them and stops at the first one that throws.
 */
using System.Collections.Generic;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageRequests : MessageRequest
    {
        public abstract IEnumerable<PostMessageRequest> Requests { get; }

        public override void Validate()
        {
            foreach (PostMessageRequest request in Requests)
                request.Validate();
        }
    }
}
