/*
 * Handler for PutFileRequest, chosen by exact runtime type. Its parameterless constructor falls
 * back to a file response manager and SyncFileService.
 */
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class PutFileRequestHandler : BrataNia.Client.Sync.Requests.RequestHandler
    {
        public PutFileRequestHandler() : this(null, null)
        {
        }

        public PutFileRequestHandler(IResponseManager responseManager, ISyncFileService fileService)
        {
            this.responseManager = responseManager ?? new FileResponseManager();
            this.fileService = fileService ?? new SyncFileService();
        }

        public override bool CanHandle(Request request)
        {
            // Compares with GetType, so subclasses of PutFileRequest are not matched.
            return request.GetType() == typeof(PutFileRequest);
        }

        protected override IResponseManager ResponseManager { get { return responseManager; } }

        protected override void HandleRequest(Request request)
        {
            var putFileRequest = (PutFileRequest)request;
            foreach (var fileItem in putFileRequest.Files)
            {
            }
        }
        private readonly IResponseManager responseManager;
        private readonly ISyncFileService fileService;
    }
}
