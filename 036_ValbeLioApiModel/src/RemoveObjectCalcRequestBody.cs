/*
 * Request body that names, by id, the object to remove from an execution context.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class RemoveObjectCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "objectId")]
        public string ObjectId { get; set; }
    }
}
