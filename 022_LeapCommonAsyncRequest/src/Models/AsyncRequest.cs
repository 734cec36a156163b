/*
 * Represents one stored async request as read back from DynamoDB and turns its stored JSON into
 * objects. The repository fills it through FromDynamoDbRecord, and most setters are private, so
 * callers only read the values. GetResult and GetRequest use the shared serializer from
 * JsonSerializerFactory, while GetStronglyTypedResult uses Json.NET defaults.
 */
using Amazon.DynamoDBv2.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Leap.Common.AsyncRequest.Models
{
    public class AsyncRequest
    {
        public Guid RequestId { get; set; }
        public string RequestTypeInfo { get; private set; }
        public DateTime CreatedDate { get; private set; }
        public Guid? UserId { get; private set; }
        public Guid FirmId { get; private set; }
        public AsyncRequestProcessStatus ProcessStatus { get; private set; }
        public string RequestJson { get; private set; }
        public string ResultJson { get; private set; }
        /// <summary>
        /// Set by the repository's read when the record is older than the configured timeout; it is
        /// not a stored attribute.
        /// </summary>
        public bool IsTimedout { get; internal set; }

        private static readonly JsonSerializerSettings settings = new JsonSerializerSettings
        {
            TypeNameHandling = TypeNameHandling.All,
            ContractResolver = new PrivateSetterContractResolver()
        };

        public object GetResult()
        {
            // Type names embedded in the JSON decide the runtime type returned; a null ResultJson
            // makes StringReader throw ArgumentNullException.
            var jsonReader = new Newtonsoft.Json.JsonTextReader(new System.IO.StringReader(ResultJson));
            return JsonSerializerFactory.GetSerializer().Deserialize(jsonReader);
        }

        public T GetStronglyTypedResult<T>() where T : class
        {
            // A blank or missing result gives null instead of a parse error, and the rest
            // deserializes with Json.NET defaults, not the shared serializer.
            if (string.IsNullOrWhiteSpace(ResultJson)) return null;
            return JsonConvert.DeserializeObject<T>(this.ResultJson);
        }

        public T GetRequest<T>()
        {
            var jsonReader = new Newtonsoft.Json.JsonTextReader(new System.IO.StringReader(RequestJson));
            return JsonSerializerFactory.GetSerializer().Deserialize<T>(jsonReader);
        }

        internal AsyncRequest FromDynamoDbRecord(Dictionary<string, AttributeValue> record)
        {
            // Builds and returns a new instance and leaves the one it is called on unchanged, so
            // callers must use the return value.
            var req = new AsyncRequest();

            if (record.ContainsKey(AsyncRequestTableSchema.RequestJson))
            {
                req.RequestJson = record[AsyncRequestTableSchema.RequestJson].S;
            }

            if (record.ContainsKey(AsyncRequestTableSchema.JsonResult))
            {
                req.ResultJson = record[AsyncRequestTableSchema.JsonResult].S;
            }

            // Status, createdDate and id are read without a ContainsKey check, so a record missing
            // any of them throws KeyNotFoundException; the stored number maps back through the
            // enum, 5 giving Queued.
            req.ProcessStatus = (AsyncRequestProcessStatus) int.Parse(record[AsyncRequestTableSchema.ProcessStatus].N);

            if (record.ContainsKey(AsyncRequestTableSchema.RequestTypeInfo))
            {
                req.RequestTypeInfo = record[AsyncRequestTableSchema.RequestTypeInfo].S;
            }

            if (record.ContainsKey(AsyncRequestTableSchema.FirmId))
            {
                // A missing firmId leaves FirmId as Guid.Empty, and a missing userId leaves UserId
                // null.
                req.FirmId = Guid.Parse(record[AsyncRequestTableSchema.FirmId].S);
            }

            if (record.ContainsKey(AsyncRequestTableSchema.UserId))
            {
                req.UserId = Guid.Parse(record[AsyncRequestTableSchema.UserId].S);
            }

            // Parses the yyyy-MM-ddTHH:mm:ss text that NewAsyncRequest writes; it carries no time
            // zone, and the timeout check compares it with DateTime.Now.
            req.CreatedDate = DateTime.Parse(record[AsyncRequestTableSchema.CreatedDate].S);
            req.RequestId = Guid.Parse(record[AsyncRequestTableSchema.RequestId].S);

            return req;
        }
    }
}
