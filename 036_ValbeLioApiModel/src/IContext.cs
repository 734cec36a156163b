/*
 * Declares context properties that Newtonsoft.Json attributes map to camelCase keys such as
 * defaultFileId; implementers must provide a getter and setter for all five.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
	public interface IContext
	{
		[JsonProperty(PropertyName = "defaultFileId")]
		string DefaultFileId { get; set; }

		[JsonProperty(PropertyName = "personInstance")]
		int PersonInstance { get; set; }

		[JsonProperty(PropertyName = "trace")]
		bool Trace { get; set; }

		[JsonProperty(PropertyName = "documentGUID")]
		string DocumentGUID { get; set; }

		[JsonProperty(PropertyName = "documentId")]
		string DocumentId { get; set; }
	}
}
