/*
 * Composite request that builds two messages from the same ids: a person update for subscribed
 * instances and a person list entry for the whole firm.
 */
using System;
using System.Collections.Generic;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostPersonAndPersonListEntryMessageRequest : PostMessageRequests
    {
        public Guid FirmId { get; set; }

        public Guid PersonId { get; set; }

        public string PersonListEntryXml { get; set; }

        protected override string ApiUrl => "api/v1/type/personandpersonlistEntry";

        /// <summary>
        /// A new array is built on each read from the current property values. Validate therefore
        /// checks FirmId, PersonId and PersonListEntryXml through the two child requests.
        /// </summary>
        public override IEnumerable<PostMessageRequest> Requests => new PostMessageRequest[]
       {
            new PostPersonMessageRequest
                {
                    FirmId = FirmId,
                    PersonId = PersonId
                },
            new PostPersonListEntryMessageRequest
                {
                    FirmId = FirmId,
                    PersonId = PersonId,
                    PersonListEntryXml = PersonListEntryXml
                }
        };
    }
}
