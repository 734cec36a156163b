/*
 * Request body for adding a main object: it carries the execution context, the object's type as a
 * string and the object itself, each under a camelCase JSON key.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class AddMainObjectCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "objectType")]
        public string ObjectType { get; set; }
        [JsonProperty(PropertyName = "object")]
        public object Object { get; set; }
    }
}
