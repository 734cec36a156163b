/*
 * Firm-wide request that carries the billing category list XML. Validate requires that XML after
 * the base checks.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/billingcategorylist
    public class PostBillingCategoryListMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string BillingCategoryListXml { get; set; }

        protected override MessageType MessageType => MessageType.BillingCategoryList;

        protected override DiscardType DiscardType => DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/billingcategorylist";

        /// <summary>
        /// BillingCategoryListXml becomes the payload through this override.
        /// </summary>
        protected override string MessageXml => BillingCategoryListXml;

        public override void Validate()
        {
            base.Validate();

            // Whitespace-only XML fails the same way null does.
            if (string.IsNullOrWhiteSpace(BillingCategoryListXml))
            {
                throw new BadDataException($"{nameof(BillingCategoryListXml)} must not be null or empty.");
            }
        }
    }
}
