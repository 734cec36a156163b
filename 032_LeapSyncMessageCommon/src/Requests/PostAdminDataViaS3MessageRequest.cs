/*
 * Firm-wide UpdateAdminDataViaS3 request that carries a URL, not data. ToMessage stores the URL in
 * MessageFile, and Validate refuses a blank URL.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/admindatavias3
    public class PostAdminDataViaS3MessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string AdminDataFileUrl { get; set; }

        protected override MessageType MessageType => MessageType.UpdateAdminDataViaS3;

        protected override DiscardType DiscardType => DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/admindatavias3";

        /// <summary>
        /// This keeps everything base.ToMessage sets and only fills in MessageFile. The request has
        /// no MessageXml override.
        /// </summary>
        public override Message ToMessage()
        {
            var message = base.ToMessage();

            //message file is actually containing the URL to the admin data set at S3
            message.MessageFile = AdminDataFileUrl;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // Only blankness is checked; the URL's format is not validated here.
            if (string.IsNullOrWhiteSpace(AdminDataFileUrl))
            {
                throw new BadDataException($"{nameof(AdminDataFileUrl)} must not be null or empty.");
            }
        }
    }
}
