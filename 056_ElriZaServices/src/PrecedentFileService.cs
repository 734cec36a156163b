/*
 * Gets a precedent document or its PDF preview as bytes from the docs API, writes them to a new
 * file in the user folder, and returns that file's path. For an older version the version info is
 * fetched first, and its type picks both the download and the file extension. Null data from a
 * download raises an ApplicationException rather than returning a path. DeletePrecedentFile
 * removes such files and logs, rather than throws, any error.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using System;
using System.IO;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class PrecedentFileService : IPrecedentFileService
    {
        private readonly ILogger _logger;
        private readonly ILeapPathService _leapPathService;
        private readonly IDocsApiService _docsApiService;
        private readonly IPrecedentInfoService _precedentInfoService;

        public PrecedentFileService(ILeapPathService leapPathService, IDocsApiService docsApiService, IPrecedentInfoService precedentInfoService)
        {
            _logger = LoggerFactory.Create<PrecedentFileService>();
            _docsApiService = docsApiService;
            _precedentInfoService = precedentInfoService;
            _leapPathService = leapPathService;
        }

        /// <summary>
        /// If isLatestDocVersion is true, docVersionId is not used and the type given by the caller
        /// sets the extension.
        /// </summary>
        public async Task<string> GetPrecedentCopy(string accessToken, string precedentId, bool isCustomOrFirmPrecedent, string docVersionId, string type, bool isLatestDocVersion)
        {
            var doctype = type;
            byte[] precedentData;
            if (isLatestDocVersion)
            {
                precedentData = await _docsApiService.DownloadPrecedent(accessToken, precedentId, isCustomOrFirmPrecedent);
            }
            else
            {
                var precedentVersionInfo = await _precedentInfoService.GetPrecedentVersionInfo(accessToken, precedentId, docVersionId);
                // The stored version type overrides the type passed in, so the extension matches
                // the downloaded version.
                doctype = precedentVersionInfo.Type;
                precedentData = await _docsApiService.DownloadPrecedentVersion(accessToken, docVersionId, precedentVersionInfo.Type, isCustomOrFirmPrecedent);
            }

            // Only null data is rejected; an empty array still writes an empty file.
            if (precedentData != null)
            {
                // A new GUID gives each copy its own name, so repeated downloads don't overwrite
                // each other; with type "docx" the file is the GUID followed by ".docx".
                var copyOfPrecedent = $"{_leapPathService.CDEUserFolderPath}\\{Guid.NewGuid()}.{doctype}";
                File.WriteAllBytes(copyOfPrecedent, precedentData);
                return copyOfPrecedent;
            }

            throw new ApplicationException("Failed to download precedent.");
        }

        public async Task<string> GetPrecedentPreview(string accessToken, string precedentId, bool isCustomOrFirmPrecedent)
        {
            byte[] precedentData = await _docsApiService.DownloadPrecedentPreview(accessToken, precedentId, isCustomOrFirmPrecedent);
            if (precedentData != null)
            {
                // The preview is always saved with a ".pdf" extension.
                var copyOfPrecedentPreview = $"{_leapPathService.CDEUserFolderPath}\\{Guid.NewGuid()}.pdf";
                File.WriteAllBytes(copyOfPrecedentPreview, precedentData);
                return copyOfPrecedentPreview;
            }

            throw new ApplicationException("Failed to download precedent.");
        }

        /// <summary>
        /// Blank or whitespace names are ignored, and any exception from the delete is logged and
        /// swallowed, so callers never see a failure.
        /// </summary>
        public void DeletePrecedentFile(string fileName)
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(fileName))
                {
                    File.Delete(fileName);
                }
            }
            catch (Exception e)
            {
                _logger.Error(e, null);
            }
        }
    }
}
