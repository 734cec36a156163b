/*
 * Downloads and unpacks content apps. For every Guid in the request it downloads
 * "<guid>.<extension>" for the current firm into the content-app folder, unzips it into a folder
 * named after the Guid, and deletes the archive.
 */
using System;
using System.IO;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Utils;
namespace BrataNia.Client.Sync.Requests
{
    class GetContentAppRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ISyncFileService _fileService;
        private readonly ICompressionService _compressionService;

        public GetContentAppRequestHandler() : this(null, null, null)
        {
        }

        public GetContentAppRequestHandler(IResponseManager responseManager, ISyncFileService fileService, ICompressionService compressionService)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _fileService = fileService ?? new SyncFileService();
            _compressionService = compressionService ?? new CompressionService();
        }

        public override bool CanHandle(Request request)
        {
            // Matches on exact runtime type, not on the header action, so derived request types
            // are not handled.
            return request.GetType() == typeof(GetContentAppRequest);
        }

        protected override IResponseManager ResponseManager => _responseManager;

        protected override void HandleRequest(Request request)
        {
            var getContentAppRequest = (GetContentAppRequest)request;
            foreach (Guid guid in getContentAppRequest.RequestedContentAppGuidList)
            {
                string contentAppZipFileName = Path.Combine(ContextManager.CurrentContext.Storage.ContentAppFolder,
                                               $"{guid}.{getContentAppRequest.FileExtension}");
                // For a guid g and item type "zip", the local path above is g.zip inside
                // ContentAppFolder and the remote name is g.zip. FirmId.Value in the download call
                // throws when the context's firm id is null.
                string contentAppFileName = $"{guid}.{getContentAppRequest.FileExtension}";

                //download and unzip Content App
                _fileService.DownloadContentApp(ContextManager.CurrentContext.FirmId.Value, 
                                                      contentAppFileName, 
                                                      contentAppZipFileName);

                // A folder per Guid is created when missing. If any step throws, the loop ends,
                // later Guids are not fetched and that archive is left in place.
                string contentAppFolderName = Path.Combine(ContextManager.CurrentContext.Storage.ContentAppFolder, guid.ToString());
                if (!Directory.Exists(contentAppFolderName))
                    Directory.CreateDirectory(contentAppFolderName);
                _compressionService.Unzip(contentAppZipFileName, contentAppFolderName, true);
                
                //clean up
                FileHelper.TryDelete(contentAppZipFileName);
            }
        }
    }
}
