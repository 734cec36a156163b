/*
 * Fetches precedent copies and previews asynchronously as strings, and deletes a precedent file by
 * name. Only the copy call selects a document version.
 */
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface IPrecedentFileService
	{
		Task<string> GetPrecedentCopy(string accessToken, string precedentId, bool isCustomOrFirmPrecedent, string docVersionId, string type, bool isLatestDocVersion);

		Task<string> GetPrecedentPreview(string accessToken, string precedentId, bool isCustomOrFirmPrecedent);

		void DeletePrecedentFile(string fileName);
	}
}
