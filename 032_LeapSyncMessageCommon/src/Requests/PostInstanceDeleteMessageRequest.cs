/*
 * Instance deletion request that carries only ids and a URL. It derives from MessageRequest, so it
 * builds no Message and has no receiver.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostInstanceDeleteMessageRequest : MessageRequest
    {
        public Guid FirmId { get; set; }
        public Guid InstanceId { get; set; }

        protected override string ApiUrl => "api/v1/type/instancedelete";

        public override void Validate()
        {
            // FirmId is checked before InstanceId.
            if (FirmId == Guid.Empty)
                throw new BadDataException("FirmId must not be empty.");
            if (InstanceId == Guid.Empty)
                throw new BadDataException("InstanceId must not be empty.");
        }
    }
}
