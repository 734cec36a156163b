using System;
using System.Collections.Generic;
using System.Linq;

namespace Leap.SyncMessage.Common.Requests
{
    //Requests for broadcasting LeapAppSchemaMessages to multiple firms.
    //This makes it easier to send the same message to all firms. 
    //It's meant to be used manually to update firms with new UIDs. 
    public class LeapAppSchemaBroadcastMessageRequest : PostMessageRequests
    {
        public List<Guid> FirmIds { get; set; }

        protected override string ApiUrl => "api/v1/type/leap-app-schema/broadcast";

        /// <summary>
        /// A null FirmIds yields null instead of an empty sequence, and each firm gets its own
        /// schema message.
        /// </summary>
        public override IEnumerable<PostMessageRequest> Requests => FirmIds?
            .Select(firmId => new LeapAppSchemaMessageRequest { FirmId = firmId });
    }
}
