/*
 * Generic request body that stores a value of type T under a key within an execution context,
 * together with an integer ttl. T fixes the value's type at compile time.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class SetCachedValueCalcRequestBody<T> : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "key")]
        public string Key { get; set; }
        [JsonProperty(PropertyName = "value")]
        public T Value { get; set; }
        [JsonProperty(PropertyName = "ttl")]
        public int Ttl { get; set; }
    }
}
