/*
 * Describes a matter type as read from JSON. Every key is JsonRequired, so a payload missing any
 * of them fails to deserialize. Some parts are typed (title, cards) and others are kept as raw
 * Newtonsoft JObject or JArray.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace ElriZa.WriteBack.DTOs
{
	public class MatterTypeDTO
	{
		[JsonProperty(PropertyName = "id"), JsonRequired]
		public string Id { get; set; }

		[JsonProperty(PropertyName = "name"), JsonRequired]
		public string Name { get; set; }

		[JsonProperty(PropertyName = "criticalDateSchemeId"), JsonRequired]
		public string CriticalDateSchemeId { get; set; }

		/// <summary>
		/// Kept as a raw JObject; SubstitutionTablesDTO in this namespace has typed properties for
		/// four named keys if a typed view is needed.
		/// </summary>
		[JsonProperty(PropertyName = "substitutionTables"), JsonRequired]
		public JObject SubstitutionTables { get; set; }

		[JsonProperty(PropertyName = "relations"), JsonRequired]
		public JArray Relations { get; set; }

		[JsonProperty(PropertyName = "title"), JsonRequired]
		public MatterTypeTitleDTO Title { get; set; }

		[JsonProperty(PropertyName = "states"), JsonRequired]
		public JArray States { get; set; }

		[JsonProperty(PropertyName = "cards"), JsonRequired]
		public List<MatterTypeCardDTO> Cards { get; set; }
	}
}
