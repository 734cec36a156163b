/*
 * Request body for evaluating one path expression within an execution context. It can start from a
 * given object id and pass free-form parameters, and all of its flags are nullable.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class EvaluatePathCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "path")]
        public string Path { get; set; }
        /// <summary>
        /// Left null unless set, unlike the two flags below, which start true.
        /// </summary>
        [JsonProperty(PropertyName = "isoDateFormat")]
        public bool? IsoDateFormat { get; set; }
        [JsonProperty(PropertyName = "params")]
        public object Params { get; set; }
        [JsonProperty(PropertyName = "objectId")]
        public string ObjectId { get; set; }
        [JsonProperty(PropertyName = "includeDefaults")]
        public bool? IncludeDefaults { get; set; } = true;
        /// <summary>
        /// Nullable like the other flags, so a caller can send null as well as true or false; it
        /// starts true.
        /// </summary>
        [JsonProperty(PropertyName = "supportTempObject")]
        public bool? SupportTempObject { get; set; } = true;
    }
}
