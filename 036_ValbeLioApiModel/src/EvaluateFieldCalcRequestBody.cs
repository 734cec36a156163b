/*
 * Request body asking the engine to evaluate one field, identified by a FieldDefinition, within an
 * execution context. It also carries a formatting flag, a defaults flag and free-form parameters.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class EvaluateFieldCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "fieldRequest")]
        public FieldDefinition FieldRequest { get; set; }
        [JsonProperty(PropertyName = "includeFormatting")]
        public bool IncludeFormatting { get; set; }
        [JsonProperty(PropertyName = "params")]
        public object Params { get; set; }
        /// <summary>
        /// Starts true, so a body built without setting it asks for defaults, while
        /// IncludeFormatting starts false.
        /// </summary>
        [JsonProperty(PropertyName = "includeDefaults")]
        public bool IncludeDefaults { get; set; } = true;
    }
}
