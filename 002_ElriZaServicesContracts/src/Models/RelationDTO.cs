/*
 * Links a child table to a parent table by id, with an order and a singleton flag, bound to
 * camelCase JSON keys.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class RelationDTO
    {
        [JsonProperty("childTableId")]
        public string ChildTableId { get; set; }

        [JsonProperty("order")]
        public int Order { get; set; }

        [JsonProperty("parentTableId")]
        public string ParentTableId { get; set; }

        [JsonProperty("singleton")]
        public bool Singleton { get; set; }
    }
}
