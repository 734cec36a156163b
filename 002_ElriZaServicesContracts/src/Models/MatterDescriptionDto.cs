/*
 * Holds two optional description strings read from the firstDescription and secondDescription JSON
 * keys.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class MatterDescriptionDto
    {
        [JsonProperty("firstDescription")]
        public string? FirstDescription { get; set; }

        [JsonProperty("secondDescription")]
        public string? SecondDescription { get; set; }
    }
}
