/*
 * Downloads the single remote file named in a GetFileRequest to the local path it carries, for the
 * firm of the current context. Both paths pass to the file service unchanged. Null constructor
 * arguments fall back to the file response manager and the default file service.
 */
using System;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetFileRequestHandler
        : BrataNia.Client.Sync.Requests.RequestHandler
    {
        public GetFileRequestHandler()
            : this(null, null)
        {
        }

        public GetFileRequestHandler(IResponseManager responseManager, ISyncFileService fileService)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _fileService = fileService ?? new SyncFileService();
        }

        public override bool CanHandle(Request request)
        {
            return request.GetType() == typeof(GetFileRequest);
        }

        protected override IResponseManager ResponseManager
        {
            get { return this._responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var getFileRequest = (GetFileRequest)request;
            // Without a current context or firm id, the handler throws an
            // InvalidOperationException that has no message, before any download starts.
            if (ContextManager.CurrentContext == null || !ContextManager.CurrentContext.FirmId.HasValue)
            {
                throw new InvalidOperationException();
            }
            _fileService.DownloadFile(ContextManager.CurrentContext.FirmId.Value, getFileRequest.RemoteFileUri, getFileRequest.LocalFileUri);
        }

        private readonly IResponseManager _responseManager;
        private readonly ISyncFileService _fileService;
    }
}
