/*
 * Async documents API contract covering precedent downloads, matter folders and documents,
 * archived matter search, document details, matter context, card and definable table data, and
 * email-to-matter lookups by internet message id.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Services
{
    public interface IDocsApiService
    {
        Task<byte[]> DownloadPrecedent(string accessToken, string precedentId, bool isCustomOrFirmPrecedent);
        /// <summary>
        /// Here the matter id comes before the access token, unlike the download methods.
        /// </summary>
        Task<List<MatterFolderInfo>> GetMatterFolders(string matterId, string accessToken);
        Task<List<GetMatterResponse>> GetArchivedMatters(string searchQuery, string accessToken);
        Task<byte[]> DownloadPrecedentVersion(string accessToken, string latestVersionId, string docType, bool isCustomOrFirmPrecedent);
        Task<List<DocumentCorrespondenceInfo>> GetMatterDocuments(string matterId, string token);
        Task<DocumentDetails> GetDocumentDetails(string documentId, string token);
        Task<byte[]> DownloadPrecedentPreview(string accessToken, string precedentId, bool isCustomOrFirmPrecedent);
        /// <summary>
        /// projectId defaults to null and the nullable testProject to false.
        /// </summary>
        Task<MatterContextDTO> GetMatterContext(string accessToken, string matterId, string projectId = null, bool? testProject = false);
        Task<List<string>> GetMattersContainingEmail(string accessToken, string internetMessageId);
        /// <summary>
        /// lastWriteTime is passed as a string, with the same optional projectId and testProject as
        /// GetMatterContext.
        /// </summary>
        Task<MatterCardsAndDefinableTablesDto> GetMatterCardsAndDefinableTables(string accessToken, string matterId, string lastWriteTime, string projectId = null, bool? testProject = false);
        Task<List<EmailMatterInformation>> GetEmailMatterInformation(string accessToken, string internetMessageId);

    }
}
