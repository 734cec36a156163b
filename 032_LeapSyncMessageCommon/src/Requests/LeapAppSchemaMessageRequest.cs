/*
 * Firm-wide request for the LeapAppSchema message type, posted to its own endpoint with no extra
 * fields or checks. The broadcast request builds one of these for each firm id.
 */
using Leap.SyncMessage.Common.Models;

namespace Leap.SyncMessage.Common.Requests
{
    public class LeapAppSchemaMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        protected override string ApiUrl => "api/v1/type/leap-app-schema";

        protected override MessageType MessageType => MessageType.LeapAppSchema;

        protected override DiscardType DiscardType => DiscardType.MessageType;
    }
}
