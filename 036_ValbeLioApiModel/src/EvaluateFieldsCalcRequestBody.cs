/*
 * Request body asking the engine to evaluate several fields in one call within an execution
 * context. One formatting flag, one defaults flag and one parameters value are shared by the whole
 * array.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class EvaluateFieldsCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "fieldRequests")]
        public FieldDefinition[] FieldRequests { get; set; }
        [JsonProperty(PropertyName = "includeFormatting")]
        public bool IncludeFormatting { get; set; }
        [JsonProperty(PropertyName = "params")]
        public object Params { get; set; }
        /// <summary>
        /// Starts true, so defaults are requested unless a caller turns them off; IncludeFormatting
        /// starts false.
        /// </summary>
        [JsonProperty(PropertyName = "includeDefaults")]
        public bool IncludeDefaults { get; set; } = true;
    }
}
