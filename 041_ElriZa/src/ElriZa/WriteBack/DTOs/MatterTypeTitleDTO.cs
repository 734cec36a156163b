/*
 * Holds how a matter title is built for the client and the other side: a text value for each, plus
 * prefix and suffix flags, with every key required.
 */
using Newtonsoft.Json;

namespace ElriZa.WriteBack.DTOs
{
	public class MatterTypeTitleDTO
	{
		[JsonProperty(PropertyName = "client"), JsonRequired]
		public string Client { get; set; }

		[JsonProperty(PropertyName = "clientPrefix"), JsonRequired]
		public bool ClientPrefix { get; set; }

		[JsonProperty(PropertyName = "clientSuffix"), JsonRequired]
		public bool ClientSuffix { get; set; }

		[JsonProperty(PropertyName = "other"), JsonRequired]
		public string Other { get; set; }

		[JsonProperty(PropertyName = "otherPrefix"), JsonRequired]
		public bool OtherPrefix { get; set; }

		[JsonProperty(PropertyName = "otherSuffix"), JsonRequired]
		public bool OtherSuffix { get; set; }
	}
}
