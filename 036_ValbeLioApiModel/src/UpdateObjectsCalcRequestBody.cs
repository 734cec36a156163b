/*
 * Generic request body that sends an array of T objects to update in a single request.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class UpdateObjectsCalcRequestBody<T> : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "objects")]
        public T[] Objects { get; set; }
    }
}
