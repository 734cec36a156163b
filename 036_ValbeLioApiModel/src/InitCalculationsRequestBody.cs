/*
 * Request body that sends a set of calculations as one encoded string together with the execution
 * context.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class InitCalculationsRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "encodedCalculations")]
        public string EncodedCalculations { get; set; }
    }
}
