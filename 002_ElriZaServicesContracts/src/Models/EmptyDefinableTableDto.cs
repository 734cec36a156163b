/*
 * Holds the same three values as CardRoleDTO, but bound to the explicit lower camel JSON keys
 * tableId, order and reference.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class EmptyDefinableTableDto
    {
        [JsonProperty("tableId")]
        public string? TableId { get; set; }

        [JsonProperty("order")]
        public int Order { get; set; }

        [JsonProperty("reference")]
        public string? Reference { get; set; }
    }
}
