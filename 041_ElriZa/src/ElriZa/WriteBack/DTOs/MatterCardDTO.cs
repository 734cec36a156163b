/*
 * Binds a matter card's JSON to typed properties. Most keys carry a double-underscore prefix, and
 * some C# names differ from their JSON keys, so code working with raw JSON must use the keys in
 * the attributes. The integer order fields default to 0 and the lists to null when their keys are
 * absent.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.WriteBack.DTOs
{
	public class MatterCardDTO
	{
		[JsonProperty(PropertyName = "__tableId")]
		public string TableId { get; set; }

		[JsonProperty(PropertyName = "__firmId")]
		public string FirmId { get; set; }

		[JsonProperty(PropertyName = "__matterId")]
		public string MatterId { get; set; }

		[JsonProperty(PropertyName = "__className")]
		public string ClassName { get; set; }

		[JsonProperty(PropertyName = "__description")]
		public string Description { get; set; }

		[JsonProperty(PropertyName = "__displayOrder")]
		public int DisplayOrder { get; set; }

		/// <summary>
		/// The JSON key here is "__inherited", not "cardId", so renaming the key changes which
		/// value fills CardId.
		/// </summary>
		[JsonProperty(PropertyName = "__inherited")]
		public string CardId { get; set; }

		[JsonProperty(PropertyName = "__fileOrder")]
		public int FileOrder { get; set; }

		[JsonProperty(PropertyName = "reference")]
		public string Reference { get; set; }

		/// <summary>
		/// The card instance's own id comes from "__id", while CardId holds the value of
		/// "__inherited".
		/// </summary>
		[JsonProperty(PropertyName = "__id")]
		public string MatterCardId { get; set; }

		[JsonProperty(PropertyName = "cardPersonList")]
		public List<string> CardPersonList { get; set; }

		[JsonProperty(PropertyName = "__classes")]
		public List<string> Classes { get; set; }
	}
}
