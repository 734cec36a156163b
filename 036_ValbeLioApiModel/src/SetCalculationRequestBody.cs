/*
 * Request body that sends calculation function text together with a function name, within an
 * execution context.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class SetCalculationRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "fnText")]
        public string FnText { get; set; }
        [JsonProperty(PropertyName = "fnName")]
        public string FnName { get; set; }
    }
}
