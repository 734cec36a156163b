/*
 * Request body that names, within an execution context, the calculation function to remove.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class RemoveCalculationRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "fnName")]
        public string FnName { get; set; }
    }
}
