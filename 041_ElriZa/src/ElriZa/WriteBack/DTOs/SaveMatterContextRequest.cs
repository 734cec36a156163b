/*
 * Carries the data to save a matter context. Only the session id and IsNewMatter are required. The
 * other keys, such as the matter JSON, matter id, card, type and default table, are optional and
 * stay null when absent.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.WriteBack.DTOs
{
	public class SaveMatterContextRequest
	{
		[JsonProperty(PropertyName = "sessionId"), JsonRequired]
		public string SessionId { get; set; }

		[JsonProperty(PropertyName = "matter")]
		public JObject Matter { get; set; }

		[JsonProperty(PropertyName = "matterId")]
		public string MatterId { get; set; }

		[JsonProperty(PropertyName = "card")]
		public JObject Card { get; set; }

		[JsonProperty(PropertyName = "matterTypeId")]
		public string MatterTypeId { get; set; }

		[JsonProperty(PropertyName = "isNewMatter"), JsonRequired]
		public bool IsNewMatter { get; set; }

		[JsonProperty(PropertyName = "defaultTableId")]
		public string DefaultTableId { get; set; }

		/// <summary>
		/// The order is held as a string, not an int, so any numeric use needs a parse.
		/// </summary>
		[JsonProperty(PropertyName = "defaultTableOrder")]
		public string DefaultTableOrder { get; set; }
	}
}
