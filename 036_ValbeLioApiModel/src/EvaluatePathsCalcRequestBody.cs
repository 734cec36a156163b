/*
 * Request body for evaluating several path expressions in one call within an execution context.
 * The fields match the single-path body except that paths is an array.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class EvaluatePathsCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        /// <summary>
        /// One request carries several paths but only one object id, one parameters value and one
        /// set of flags.
        /// </summary>
        [JsonProperty(PropertyName = "paths")]
        public string[] Paths { get; set; }
        [JsonProperty(PropertyName = "isoDateFormat")]
        public bool? IsoDateFormat { get; set; }
        [JsonProperty(PropertyName = "params")]
        public object Params { get; set; }
        [JsonProperty(PropertyName = "objectId")]
        public string ObjectId { get; set; }
        [JsonProperty(PropertyName = "includeDefaults")]
        public bool? IncludeDefaults { get; set; } = true;
        /// <summary>
        /// Starts true like IncludeDefaults, while IsoDateFormat starts null.
        /// </summary>
        [JsonProperty(PropertyName = "supportTempObject")]
        public bool? SupportTempObject { get; set; } = true;
    }
}
