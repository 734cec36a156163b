/*
 * Carries a session id and a card id; JsonRequired makes deserialization throw if either key is
 * missing.
 */
using Newtonsoft.Json;

namespace ElriZa.WriteBack.DTOs
{
	public class GetCardRequest
	{
		[JsonProperty(PropertyName = "sessionId"), JsonRequired]
		public string SessionId { get; set; }

		[JsonProperty(PropertyName = "cardId"), JsonRequired]
		public string CardId { get; set; }
	}
}
