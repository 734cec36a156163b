/*
 * Generic request body that sends one object of type T to update within an execution context.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class UpdateObjectCalcRequestBody<T> : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "object")]
        public T Object { get; set; }
    }
}
