/*
 * Ties an attachment file to email, matter and document ids, with a DateTimeOpen value that keeps
 * its offset.
 */
using System;

namespace ElriZa.Services.Contracts.Models
{
	public class BillableAttachment
	{
		public string? FileName { get; set; }

		public string? FilePath { get; set; }

		public string? EmailDocumentId { get; set; }

		public string? MatterId { get; set; }

		public string? AttachmentDocumentId { get; set; }

		public DateTimeOffset DateTimeOpen { get; set; }
	}
}
