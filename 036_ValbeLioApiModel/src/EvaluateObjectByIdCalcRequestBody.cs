/*
 * Request body for evaluating one object by its id within an execution context. Its flags choose
 * whether calculations are included, whether dates use ISO format and whether defaults are
 * applied.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class EvaluateObjectByIdCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "objectId")]
        public string ObjectId { get; set; }
        [JsonProperty(PropertyName = "includeCalcs")]
        public bool IncludeCalcs { get; set; }
        [JsonProperty(PropertyName = "isoDateFormat")]
        public bool IsoDateFormat { get; set; }
        /// <summary>
        /// Initialized to true, while IncludeCalcs and IsoDateFormat start false, so only defaults
        /// are requested when no flag is set.
        /// </summary>
        [JsonProperty(PropertyName = "includeDefaults")]
        public bool IncludeDefaults { get; set; } = true;
    }
}
