/*
 * Request body for creating a new object of a named type within an execution context, with an
 * untyped options value.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class NewObjectCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "objectType")]
        public string ObjectType { get; set; }
        [JsonProperty(PropertyName = "options")]
        public object Options { get; set; }
    }
}
