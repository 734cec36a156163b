/*
 * Request body for fetching the execution context's object of a named type. It carries flags for
 * applying the event source and for enriching objects, and both start false.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class GetExecutionContextObjectCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "objectType")]
        public string ObjectType { get; set; }
        [JsonProperty(PropertyName = "applyEventSource")]
        public bool ApplyEventSource { get; set; }
        [JsonProperty(PropertyName = "enrichObjects")]
        public bool EnrichObjects { get; set; }
    }
}
