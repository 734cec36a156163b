/*
 * Builds a table lookup by id, name or JS name; each list starts empty, so callers add only the
 * criteria they need.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ElriZa.WriteBack.DTOs
{
	public class TableQueryRequestDTO
	{
		[JsonProperty("idList")]
		public List<string> IdList { get; set; } = new List<string>();
		[JsonProperty("nameList")]
		public List<string> NameList { get; set; } = new List<string>();
		[JsonProperty("jsNameList")]
		public List<string> JsNameList { get; set; } = new List<string>();
	}
}
