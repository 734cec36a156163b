/*
 * Handles SubscribeMatter requests through the subscription service's no-documents variant. On
 * success it fetches the result files through the base class and raises a SyncFileReceivedEvent
 * for each. A NotFound result becomes a DataAccessDeniedException, and any other code becomes a
 * generic exception. The constructor takes the file service, the compression service and the
 * response manager in that order, which differs from the card handler, so positional callers must
 * match it.
 */
using System;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Errors;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using FileHelper = BrataNia.Common.Utils.FileHelper;

namespace BrataNia.Client.Sync.Requests
{
    internal class SubscribeMatterRequestHandler : FileResultRequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ISyncFileService _fileService;
        private readonly ICompressionService _compressionService;

        /// <summary>
        /// Nulls are replaced by default implementations for all three services.
        /// </summary>
        public SubscribeMatterRequestHandler() : this(null, null, null)
        {
        }

        public SubscribeMatterRequestHandler(ISyncFileService fileService, ICompressionService compressionService, IResponseManager responseManager)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _fileService = fileService ?? new SyncFileService();
            _compressionService = compressionService ?? new CompressionService();
        }

        /// <summary>
        /// Determines whether this handler can handle the specified request.
        /// </summary>
        /// <param name="request">The request.</param>
        /// <returns>
        /// 	<c>true</c> if the handler this instance can handle the specified request; otherwise, <c>false</c>.
        /// </returns>
        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.SubscribeMatter;
        }

        /// <summary>
        /// Gets the response manager.
        /// </summary>
        /// <value>The response manager.</value>
        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }

        protected override ISyncFileService FileService
        {
            get { return _fileService; }
        }

        protected override ICompressionService CompressionService
        {
            get { return _compressionService; }
        }

        protected override void HandleRequest(Request request)
        {
            var subscribeMatterRequest = (SubscribeMatterRequest)request;
            var subscriptionService = new ProxyFactory().CreateSubscriptionServiceProxy();
        
            // The token comes from the current context; the request id and matter id come from the
            // request.
            var result = subscriptionService.SubscribeMatterNoDocs(ContextManager.CurrentContext.Token, subscribeMatterRequest.Header.RequestId, subscribeMatterRequest.MatterId);
            if(result.Code == ResultCode.Success)
            {
                // The header's firm id selects where the result files are fetched from.
                var files = GetResultFiles(subscribeMatterRequest.Header.FirmId, result);
                foreach(var file in files)
                {
                    DomainEvents.RaiseEvent(new SyncFileReceivedEvent(new SyncFile(file, null, true)));    
                }
                
            }
            else if (result.Code == ResultCode.NotFound)
            {
                throw new DataAccessDeniedException(string.Format("user {0} does not have access to the matter {1}", request.Header.UserId, subscribeMatterRequest.MatterId));
            }
            else
            {
                // Any code other than Success or NotFound lands here.
                throw new Exception(string.Format("subscribe matter {0} failed ", subscribeMatterRequest.MatterId));
            }
        }
    }
}
