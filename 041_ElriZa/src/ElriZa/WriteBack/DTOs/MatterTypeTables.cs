/*
 * Holds three shapes for a matter type's substitution tables. SubstitutionTablesDTO requires four
 * party keys, each a raw JObject. SubstitutionTableDTO requires a tables array and a mandatory
 * flag. MatterTypeTableDTO names one table by id and name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.WriteBack.DTOs
{
	public class SubstitutionTablesDTO
	{
		[JsonProperty(PropertyName = "client"), JsonRequired]
		public JObject Client { get; set; }

		[JsonProperty(PropertyName = "otherSide"), JsonRequired]
		public JObject OtherSide { get; set; }

		[JsonProperty(PropertyName = "otherSideSolicitor"), JsonRequired]
		public JObject OtherSideSolicitor { get; set; }

		[JsonProperty(PropertyName = "otherSideInsurer"), JsonRequired]
		public JObject OtherSideInsurer { get; set; }
	}

	public class SubstitutionTableDTO
	{
		[JsonProperty(PropertyName = "tables"), JsonRequired]
		public JArray Tables { get; set; }

		[JsonProperty(PropertyName = "mandatory"), JsonRequired]
		public bool Mandatory { get; set; }
	}

	public class MatterTypeTableDTO
	{
		/// <summary>
		/// The key must be present when deserializing, while the C# annotation allows the property
		/// to be null.
		/// </summary>
		[JsonProperty(PropertyName = "tableId"), JsonRequired]
#nullable enable
		public string? TableId { get; set; }
#nullable disable

		[JsonProperty(PropertyName = "tableName")]
		public string TableName { get; set; }

		/// <summary>
		/// A nullable bool separates an absent key (null) from an explicit false.
		/// </summary>
		[JsonProperty(PropertyName = "default")]
		public bool? Default { get; set; }
	}
}
