/*
 * Describes one card slot of a matter type. Table id, type, order and default flag are
 * JsonRequired, so deserialization fails when any of them is missing.
 */
using Newtonsoft.Json;

namespace ElriZa.WriteBack.DTOs
{
	public class MatterTypeCardDTO
	{
		[JsonProperty(PropertyName = "tableId"), JsonRequired]
		public string TableId { get; set; }

		[JsonProperty(PropertyName = "type"), JsonRequired]
		public string Type { get; set; }

		[JsonProperty(PropertyName = "order"), JsonRequired]
		public int Order { get; set; }

		[JsonProperty(PropertyName = "default"), JsonRequired]
		public bool Default { get; set; }

		/// <summary>
		/// These two keys are optional; when absent, DeleteCode stays 0 and MatterTypeId stays
		/// null.
		/// </summary>
		[JsonProperty(PropertyName = "deleteCode")]
		public int DeleteCode { get; set; }

		[JsonProperty(PropertyName = "matterTypeId")]
		public string MatterTypeId { get; set; }
	}
}
