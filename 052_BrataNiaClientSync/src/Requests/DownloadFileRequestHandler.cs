/*
 * Downloads each requested file into a local directory chosen by the directory resolver from the
 * entity name and the current context. The handler requires a current context with a firm id. Each
 * file name is confined to that directory before use. The entity selects the service call: no
 * entity goes to DownloadDocument, "documentregister" in any case goes to
 * DownloadDocumentRegistry, and any other entity goes to DownloadFile with the entity joined to
 * the file name as the remote path.
 */
using System;
using System.IO;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class DownloadFileRequestHandler
        : RequestHandler
    {
        public DownloadFileRequestHandler()
            : this(null, null, null)
        {

        }

        public DownloadFileRequestHandler(IResponseManager responseManager, ISyncFileService fileService, IDirectoryResolver directoryResolver)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _fileService = fileService ?? new SyncFileService();
            _directoryResolver = directoryResolver ?? new DirectoryResolver();
        }

        public override bool CanHandle(Request request)
        {
            return request.GetType() == typeof(DownloadFileRequest);
        }

        protected override IResponseManager ResponseManager
        {
            get { return this._responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var getFileRequest = (DownloadFileRequest)request;
            // Fails before any download when there is no context or no firm id.
            if (ContextManager.CurrentContext == null || !ContextManager.CurrentContext.FirmId.HasValue)
            {
                throw new System.InvalidOperationException("request can not be handled without knowning the firm id.");
            }

            var firmId = ContextManager.CurrentContext.FirmId;
            var localDirectory = _directoryResolver.ResolveByEntity(getFileRequest.EntityName, ContextManager.CurrentContext);
            foreach (string fileName in getFileRequest.RequestedFileNames)
            {
                // Names are checked one at a time inside the loop. A rejected name stops the
                // request, and files handled before it stay downloaded.
                var localFile = CombineWithinDirectory(localDirectory, fileName);
                if (string.IsNullOrEmpty(getFileRequest.EntityName))
                {
                    _fileService.DownloadDocument(firmId.Value, fileName, localFile);
                }
                else
                {
                    if (getFileRequest.EntityName.ToLower() == "documentregister")
                    {
                        _fileService.DownloadDocumentRegistry(firmId.Value, fileName, localFile);
                    }
                    else
                    {
                        // Path.Combine joins the entity and file name with the local directory
                        // separator.
                        var remoteFolder = Path.Combine(getFileRequest.EntityName, fileName);
                        _fileService.DownloadFile(firmId.Value, remoteFolder, localFile);
                    }
                }
            }
        }

        /// <summary>
        /// Resolves the directory and the combined path to full paths and requires the combined
        /// path to start with the directory plus a separator, ignoring case. With directory
        /// "C:\sync", the name "..\x.txt" resolves to "C:\x.txt", which does not start with
        /// "C:\sync\", so it is rejected. The trailing separator also stops a sibling such as
        /// "C:\sync2" from matching. An empty directory means the current working directory.
        /// </summary>
        private static string CombineWithinDirectory(string directory, string fileName)
        {
            var combined = Path.Combine(directory, fileName);
            var basePath = Path.GetFullPath(string.IsNullOrEmpty(directory) ? "." : directory);
            var prefix = basePath.EndsWith(Path.DirectorySeparatorChar.ToString())
                ? basePath
                : basePath + Path.DirectorySeparatorChar;
            if (!Path.GetFullPath(combined).StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
            {
                throw new BadRequestException(string.Format("file name {0} is not valid.", fileName));
            }
            return combined;
        }

        private readonly IResponseManager _responseManager;
        private readonly ISyncFileService _fileService;
        private readonly IDirectoryResolver _directoryResolver;
    }
}
