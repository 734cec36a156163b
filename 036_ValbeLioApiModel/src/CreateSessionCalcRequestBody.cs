/*
 * Request body whose only content is the execution context a session is created from.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class CreateSessionCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
    }
}
