/*
 * Bundles a matter id with its definable tables, matter cards, empty tables and empty card roles,
 * each as a nullable list under a lower camel JSON key.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class MatterCardsAndDefinableTablesDto
    {
        [JsonProperty("matterId")]
        public string? MatterId { get; set; }

        [JsonProperty("definableTables")]
        public List<DefinableTableDto>? DefinableTables { get; set; }

        [JsonProperty("emptyDefinableTables")]
        public List<EmptyDefinableTableDto>? EmptyDefinableTables { get; set; }

        [JsonProperty("matterCards")]
        public List<MatterCardDTO>? MatterCards { get; set; }

        /// <summary>
        /// Empty card roles reuse CardRoleDTO, which binds its keys by property name.
        /// </summary>
        [JsonProperty("emptyCardRoles")]
        public List<CardRoleDTO>? EmptyCardRoles { get; set; }
    }
}
