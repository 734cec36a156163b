/*
 * Attribute names in the async request table, shared by the record writer, the reader and the
 * repository's keys and update expressions. Changing a value changes which attribute is read or
 * written, so items already stored would no longer match.
 */
namespace Leap.Common.AsyncRequest.Models
{
    internal class AsyncRequestTableSchema
    {
        public const string RequestId = "id";
        public const string FirmId = "firmId";
        public const string UserId = "userId";
        public const string RequestType = "requestType";
        public const string ProcessStatus = "processStatus";
        public const string RequestJson = "requestJson";
        public const string JsonResult = "jsonResult";
        public const string CreatedDate = "createdDate";
        public const string InstanceId = "instanceId";
        public const string ExpiryDate = "expiryDate";
        public const string RequestTypeInfo = "requestTypeInfo";

    }
}
