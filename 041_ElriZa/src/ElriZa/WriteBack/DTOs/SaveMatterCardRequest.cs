/*
 * Defines request bodies for saving and removing a matter card. For a save, the card's data is
 * typed as ZalraRo and IsNewMatterCard chooses between create and update. The save flag is
 * required in both requests, so it must always be sent explicitly. Removal needs only the session,
 * the matter and the matter card id.
 */
using ElriZa.Content.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.WriteBack.DTOs
{
	public class SaveMatterCardRequest
	{
		[JsonProperty(PropertyName = "sessionId"), JsonRequired]
		public string SessionId { get; set; }

		[JsonProperty(PropertyName = "matterId"), JsonRequired]
		public string MatterId { get; set; }

		[JsonProperty(PropertyName = "matterCard"), JsonRequired]
		public ZalraRo MatterCard { get; set; }

		/// <summary>
		/// This is the only optional key in the save request; it is null when omitted.
		/// </summary>
		[JsonProperty(PropertyName = "card")]
		public JObject Card { get; set; }

		[JsonProperty(PropertyName = "isNewMatterCard"), JsonRequired]
		public bool IsNewMatterCard { get; set; }

		[JsonProperty(PropertyName = "saveToServer"), JsonRequired]
		public bool SaveToServer { get; set; }
	}

	public class RemoveMatterCardRequest
	{
		[JsonProperty(PropertyName = "sessionId"), JsonRequired]
		public string SessionId { get; set; }

		[JsonProperty(PropertyName = "matterId"), JsonRequired]
		public string MatterId { get; set; }

		/// <summary>
		/// Names the matter card instance to remove, not the card it is based on.
		/// </summary>
		[JsonProperty(PropertyName = "matterCardId"), JsonRequired]
		public string MatterCardId { get; set; }

		[JsonProperty(PropertyName = "saveToServer"), JsonRequired]
		public bool SaveToServer { get; set; }
	}
}
