/*
 * Maps a card's JSON "__id" and "reference" keys onto properties through Newtonsoft.Json
 * attributes.
 */
using Newtonsoft.Json;

namespace ElriZa.WriteBack.DTOs
{
    public class CardDTO
    {
        [JsonProperty(PropertyName = "__id")]
        public string Id { get; set; }

        [JsonProperty(PropertyName = "reference")]
        public string Reference { get; set; }
    }
}
