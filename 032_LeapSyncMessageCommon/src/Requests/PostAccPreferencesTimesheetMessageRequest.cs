/*
 * Firm-wide request that carries the timesheet accounting preferences XML. Validate checks the
 * base rules first and then requires the XML.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/accpreferencestimesheet
    public class PostAccPreferencesTimesheetMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string AccPreferencesTimesheetXml { get; set; }

        /// <summary>
        /// The message type is AccountingPreferencesUpdate, not the AccPreferences type used by the
        /// plain preferences request, even though the route name looks alike.
        /// </summary>
        protected override MessageType MessageType => MessageType.AccountingPreferencesUpdate;

        protected override DiscardType DiscardType => DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/accpreferencestimesheet";

        /// <summary>
        /// The timesheet XML becomes the message payload through this override.
        /// </summary>
        protected override string MessageXml => AccPreferencesTimesheetXml;

        public override void Validate()
        {
            base.Validate();

            // A whitespace-only string such as " " fails here just like null or "".
            if (string.IsNullOrWhiteSpace(AccPreferencesTimesheetXml))
            {
                throw new BadDataException($"{nameof(AccPreferencesTimesheetXml)} must not be null or empty.");
            }
        }
    }
}
