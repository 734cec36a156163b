/*
 * Describes a single value write into a matter. The value is placed at a matter value path inside
 * a definable table, found by class name and table path, and may sit under an existing root
 * object. Five string keys are JsonRequired. Value is checked by DataAnnotations instead, so it is
 * enforced only where model validation runs.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.ComponentModel.DataAnnotations;

namespace ElriZa.WriteBack.DTOs
{
	public class UpdateMatterValueRequest
	{
		[JsonProperty(PropertyName = "sessionId"), JsonRequired]
		public string SessionId { get; set; }

		[JsonProperty(PropertyName = "matterId"), JsonRequired]
		public string MatterId { get; set; }

		[JsonProperty(PropertyName = "definableTableClassName"), JsonRequired]
		public string DefinableTableClassName { get; set; }

		[JsonProperty(PropertyName = "definableTablePath"), JsonRequired]
		public string DefinableTablePath { get; set; }

		[JsonProperty(PropertyName = "matterValuePath"), JsonRequired]
		public string MatterValuePath { get; set; }

		/// <summary>
		/// Required with AllowEmptyStrings accepts an empty string as a valid value, and JToken
		/// allows any JSON type here.
		/// </summary>
		[JsonProperty(PropertyName = "value"), Required(AllowEmptyStrings = true)]
		public JToken Value { get; set; }

		[JsonProperty(PropertyName = "rootObjectId")]
		public string RootObjectId { get; set; }

		/// <summary>
		/// An int that is 0 when the key is omitted.
		/// </summary>
		[JsonProperty(PropertyName = "displayOrder")]
		public int DisplayOrder { get; set; }

		/// <summary>
		/// False when omitted.
		/// </summary>
		[JsonProperty(PropertyName = "rootObjectExpectedToExist")]
		public bool RootObjectExpectedToExist { get; set; }

		[JsonProperty(PropertyName = "dataType")]
		public string DataType { get; set; }

		/// <summary>
		/// Defaults to true when the key is absent.
		/// </summary>
		[JsonProperty(PropertyName = "saveToServer")]
		public bool SaveToServer { get; set; } = true;
	}
}
