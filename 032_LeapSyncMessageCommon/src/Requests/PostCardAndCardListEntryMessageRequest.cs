using System;
using System.Collections.Generic;

namespace Leap.SyncMessage.Common.Requests
{
    //This API is made by combining the APIs for creating card and cardlistentry messages
    //Messages on both APIs must succeed, this is managed by the client-lib
    public class PostCardAndCardListEntryMessageRequest : PostMessageRequests
    {
        public Guid FirmId { get; set; }

        public Guid CardId { get; set; }

        public string CardListEntryXml { get; set; }

        /// <summary>
        /// One call to this endpoint stands for two requests, a card message and a card list entry
        /// message.
        /// </summary>
        protected override string ApiUrl => "api/v1/type/cardandcardlistentry";

        /// <summary>
        /// Each access builds new request objects from the current property values, so set FirmId,
        /// CardId and the XML first.
        /// </summary>
        public override IEnumerable<PostMessageRequest> Requests => new PostMessageRequest[]
        {
            new PostCardMessageRequest
            {
                FirmId = FirmId,
                CardId = CardId
            },
            new PostCardListEntryMessageRequest
            {
                FirmId = FirmId,
                CardId = CardId,
                CardListEntryXml = CardListEntryXml
            }
        };
    }
}
