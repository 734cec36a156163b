using Amazon.DynamoDBv2.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Leap.Common.AsyncRequest.Models
{
    /// <summary>
    /// Builds a new async request for one firm and turns it into the attribute map that CreateAsync
    /// puts into DynamoDB. The constructor fixes the id, the creation and expiry times, the Queued
    /// status and the type name of T. Callers may set UserId and attach a payload with
    /// SetRequestObject before they pass the request to the repository. Most state is private and
    /// leaves the object only through ToDynamoDbRecord.
    /// </summary>
    public class NewAsyncRequest<T> where T : class
    {
        public NewAsyncRequest(Guid firmId)
        {
            // A firm is required: Guid.Empty is rejected before any other field is set.
            if(firmId == Guid.Empty) throw new ArgumentException("firmId must not be empty");

            RequestId = Guid.NewGuid();
            CreatedDate = DateTime.Now;
            ProcessStatus = AsyncRequestProcessStatus.Queued;
            FirmId = firmId;
            // Expiry is fourteen days after construction and reads the clock a second time.
            ExpiryDate = DateTime.Now.AddDays(14);
            RequestTypeInfo = typeof(T).FullName;
        }

        public Guid RequestId { get; }
        public Guid? UserId { get; set; }
        public Guid FirmId { get;  }
        private DateTime CreatedDate { get; }
        private DateTime ExpiryDate { get; set; }
        private AsyncRequestProcessStatus ProcessStatus { get; set; }
        private string RequestTypeInfo { get; set; }
        private string RequestJson { get; set; }

        private static readonly JsonSerializerSettings settings = new JsonSerializerSettings
        {
            TypeNameHandling = TypeNameHandling.All,
            ContractResolver = new PrivateSetterContractResolver()
        };

        public NewAsyncRequest<T> SetRequestObject(T request)
        {
            // Uses its own settings, not the shared serializer, and embeds type names so
            // GetRequest can rebuild the object; it returns this so calls can be chained.
            RequestJson = JsonConvert.SerializeObject(request, settings);
            RequestTypeInfo = typeof(T).FullName;
            return this;
        }

        internal Dictionary<string, AttributeValue> ToDynamoDbRecord()
        {
            var record = new Dictionary<string, AttributeValue>();
            record[AsyncRequestTableSchema.RequestId] = new AttributeValue { S = RequestId.ToString() };
            record[AsyncRequestTableSchema.FirmId] = new AttributeValue { S = FirmId.ToString() };
            // UserId and RequestJson are written only when present, so a request without a payload
            // has no requestJson attribute and the reader leaves RequestJson null.
            if (UserId.HasValue)
            {
                record[AsyncRequestTableSchema.UserId] = new AttributeValue { S = UserId.ToString() };
            }
            record[AsyncRequestTableSchema.RequestTypeInfo] = new AttributeValue { S = RequestTypeInfo };
            if (!string.IsNullOrWhiteSpace(RequestJson))
            {
                record[AsyncRequestTableSchema.RequestJson] = new AttributeValue { S = RequestJson };
            }
            // Status is stored as its enum number, so a new request writes 5 for Queued.
            record[AsyncRequestTableSchema.ProcessStatus] = new AttributeValue { N = ((int) ProcessStatus).ToString() };
            // Dates are written as local time to the second with no zone: 2:05:07.900 pm becomes
            // T14:05:07, and the fraction is dropped.
            record[AsyncRequestTableSchema.CreatedDate] = new AttributeValue { S = CreatedDate.ToString("yyyy-MM-ddTHH:mm:ss") };
            record[AsyncRequestTableSchema.ExpiryDate] = new AttributeValue { S = ExpiryDate.ToString("yyyy-MM-ddTHH:mm:ss")};

            return record;
        }
    }
}
