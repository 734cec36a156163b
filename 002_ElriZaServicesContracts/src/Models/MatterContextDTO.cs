/*
 * Holds a matter with its people, cards, tables, relations and pending precedents from one JSON
 * payload, mixing typed arrays with raw JArray members.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services.Contracts.Models
{
    public class MatterContextDTO
    {
        [JsonProperty(PropertyName = "matter")]
        public MatterDTO? Matter { get; set; }

        /// <summary>
        /// People, Cards and PendingPrecedents stay JArray values, so their items are read through
        /// JToken access rather than through models.
        /// </summary>
        [JsonProperty(PropertyName = "people")]
        public JArray? People { get; set; }

        [JsonProperty(PropertyName = "definableTables")]
        public MatterDefinableTableDTO[]? DefinableTables { get; set; }

        /// <summary>
        /// emptyDefinableTables binds to CardRoleDTO here, whereas MatterCardsAndDefinableTablesDto
        /// uses EmptyDefinableTableDto for the same key.
        /// </summary>
        [JsonProperty(PropertyName = "emptyDefinableTables")]
        public CardRoleDTO[]? EmptyDefinableTables { get; set; }

        [JsonProperty(PropertyName = "matterCards")]
        public MatterCardDTO[]? MatterCards { get; set; }

        [JsonProperty(PropertyName = "emptyCardRoles")]
        public CardRoleDTO[]? EmptyCardRoles { get; set; }

        [JsonProperty(PropertyName = "cards")]
        public JArray? Cards { get; set; }

        [JsonProperty(PropertyName = "relations")]
        public RelationDTO[]? Relations { get; set; }

        [JsonProperty(PropertyName = "pendingPrecedents")]
        public JArray? PendingPrecedents { get; set; }
    }
}
