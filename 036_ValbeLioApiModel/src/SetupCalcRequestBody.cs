/*
 * Request body for setup that names the region, environment and brand as plain strings and gives a
 * class path, without any execution context.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class SetupCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "region")]
        public string Region { get; set; }

        [JsonProperty(PropertyName = "env")]
        public string Env { get; set; }

        [JsonProperty(PropertyName = "brand")]
        public string Brand { get; set; }

        [JsonProperty(PropertyName = "classPath")]
        public string ClassPath { get; set; }
    }
}
