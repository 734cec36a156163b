/*
 * Request body for evaluating the object found by a table id and file order rather than by an
 * object id, with flags for calculations and defaults.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class EvaluateObjectByTableIdFileOrderCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "tableId")]
        public string TableId { get; set; }
        [JsonProperty(PropertyName = "fileOrder")]
        public int FileOrder { get; set; }
        [JsonProperty(PropertyName = "includeCalcs")]
        public bool IncludeCalcs { get; set; }
        /// <summary>
        /// True unless changed, whereas IncludeCalcs starts false, so a bare request asks for
        /// defaults but not calculations.
        /// </summary>
        [JsonProperty(PropertyName = "includeDefaults")]
        public bool IncludeDefaults { get; set; } = true;
    }
}
