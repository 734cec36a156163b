/*
 * Wraps a list of table query results, each bound by camel-case JSON names.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.WriteBack.DTOs
{
	public class TableQueryResponseDTO
	{
		/// <summary>
		/// Has no attribute, so it binds to a "Data" key, matched case-insensitively when reading.
		/// </summary>
		public List<TableQueryDTO> Data { get; set; }
	}

	public class TableQueryDTO
	{
		[JsonProperty("id")]
		public string Id { get; set; }
		[JsonProperty("jsName")]
		public string JSName { get; set; }
		[JsonProperty("name")]
		public string TableName { get; set; }
		[JsonProperty("docName")]
		public string DocName { get; set; }
		[JsonProperty("isBasedOnCard")]
		public bool IsBasedOnCard { get; set; }
		[JsonProperty("isSingleton")]
		public bool IsSingleton { get; set; }
		[JsonProperty("tableType")]
		public string TableType { get; set; }	
	}
}
