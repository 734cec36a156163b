/*
 * Holds shared documents, each with a recipient email, a url and document ids.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
	public class ObvoLioShareV2Response
	{
		public List<ObvoLioShareV2Document>? Documents { get; set; }
	}

	public class ObvoLioShareV2Document
	{
		public string? RecipientEmail { get; set; }

		public string? DocumentId { get; set; }

		public string? Url { get; set; }

		public string? OriginalDocumentId { get; set; }

		/// <summary>
		/// Id prefers OriginalDocumentId and falls back to DocumentId when that is null or empty;
		/// for example, an empty original with document d1 gives d1.
		/// </summary>
		public string? Id => string.IsNullOrEmpty(OriginalDocumentId) ? DocumentId : OriginalDocumentId;
	}
}
