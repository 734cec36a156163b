/*
 * Describes a table and its layouts, bound by camel-case JSON names, where the JSON "name" fills
 * TableName.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.WriteBack.DTOs
{
	public class TableDTOV2
	{
		[JsonProperty("tableId")]
		#nullable enable
		public string? TableId { get; set; }
		#nullable disable
		[JsonProperty("jsName")]
		public string JSName { get; set; }
		[JsonProperty("name")]
		public string TableName { get; set; }
		[JsonProperty("isBasedOnCard")]
		public bool IsBasedOnCard { get; set; }
		[JsonProperty("isSingleton")]
		public bool IsSingleton { get; set; }
		[JsonProperty("tableType")]
		public string TableType { get; set; }
		/// <summary>
		/// Starts as an empty list, so when the key is absent, code can iterate without a null
		/// check.
		/// </summary>
		[JsonProperty("layouts")]
		public List<LayoutDTOV2> Layouts { get; set; } = new List<LayoutDTOV2>();
	}
}
