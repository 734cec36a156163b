/*
 * Describes a layout for a matter type, with an optional state and a description field id, all
 * bound by camel-case JSON names.
 */
using Newtonsoft.Json;

namespace ElriZa.WriteBack.DTOs
{
	public class LayoutDTOV2
	{
		[JsonProperty(PropertyName = "matterTypeId")]
		public string MatterTypeId { get; set; }
		#nullable enable
		/// <summary>
		/// The nullable annotation marks State alone as allowed to be null, for example when no
		/// state is given.
		/// </summary>
		[JsonProperty(PropertyName = "state")]
		public string? State { get; set; }
		#nullable disable
		[JsonProperty(PropertyName = "descriptionFieldId")]
		public string DescriptionFieldId { get; set; }
	}
}
