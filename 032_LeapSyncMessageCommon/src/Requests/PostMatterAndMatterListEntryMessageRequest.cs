using System;
using System.Collections.Generic;

namespace Leap.SyncMessage.Common.Requests
{
    //This API is made by combining the APIs for creating matter and matterlistentry messages
    //Messages on both APIs must succeed, this is managed by the client-lib
    public class PostMatterAndMatterListEntryMessageRequest : PostMessageRequests
    {
        public Guid FirmId { get; set; }

        public Guid MatterId { get; set; }

        public string MatterListEntryXml { get; set; }

        /// <summary>
        /// One call to this endpoint stands for two requests, a matter message and a matter list
        /// entry message.
        /// </summary>
        protected override string ApiUrl => "api/v1/type/matterandmatterlistentry";

        /// <summary>
        /// The two requests are rebuilt on every access from the current FirmId, MatterId and XML.
        /// </summary>
        public override IEnumerable<PostMessageRequest> Requests => new PostMessageRequest[]
        {
            new PostMatterMessageRequest
            {
                FirmId = FirmId,
                MatterId = MatterId
            },
            new PostMatterListEntryMessageRequest
            {
                FirmId = FirmId,
                MatterId = MatterId,
                MatterListEntryXml = MatterListEntryXml
            }
        };
    }
}
