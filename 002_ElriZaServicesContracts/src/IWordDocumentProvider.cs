/*
 * Exposes a Word interop Document through a single read-only property.
 */
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services.Contracts
{
	public interface IWordDocumentProvider
	{
		Document WordDocument { get; }
	}
}
