/*
 * Declares calls to a documents API, each authorised by a passed access token. They fetch cards,
 * save and delete definable tables, save matter packages, and download document bytes by version
 * file name.
 */
using ElriZa.Core.DTOs;
using Newtonsoft.Json.Linq;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services.Contracts
{
	public interface IDocsApiService
	{
		Task<object> GetCard(string accessToken, string cardId);

		Task<string> SaveDefinableTable(string accessToken, string matterId, string definableTable);

		/// <summary>
		/// The order is passed as a string.
		/// </summary>
		Task<bool> DeleteDefinableTable(string accessToken, string matterId, string tableId, string order);

		Task<string> SaveMatterPackage(string accessToken, object matterPackageData);

		/// <summary>
		/// Returns raw bytes; the optional convertToPdf flag defaults to false.
		/// </summary>
		Task<byte[]> GetDocumentByVersionFileName(string accessToken, string documentVersionFileName, bool convertToPdf = false);
	}
}
