/*
 * Lists the matter data that fields depend on, split into matter details, critical dates, cards
 * and definable table groups, each serialized under a camelCase JSON name.
 * UpdateCustomXmlPartsFieldsResponse carries it alongside the updated XML.
 */
using System.Collections.Generic;
using ElriZa.Content.Models;
using Newtonsoft.Json;

namespace ElriZa.Core.DTOs
{
    public class MatterFieldDependenciesResponse
    {
        [JsonProperty(PropertyName = "matterDetails")]
        public List<LeapMatterField> MatterDetails { get; set; }
        
        [JsonProperty(PropertyName = "criticalDates")]
        public List<LeapMatterField> CriticalDates { get; set; }
        
        [JsonProperty(PropertyName = "cards")]
        public List<ZalraRo> Cards { get; set; }
        
        [JsonProperty(PropertyName = "definableTables")]
        public List<LeapDefinableTableGroup> DefinableTables { get; set; }
    }
}
