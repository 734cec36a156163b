/*
 * Request body that sends one object to add, together with the execution context it belongs to.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class AddObjectCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "object")]
        public object Object { get; set; }
    }
}
