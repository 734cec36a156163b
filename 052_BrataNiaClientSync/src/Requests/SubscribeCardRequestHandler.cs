/*
 * Handles SubscribeCard requests by calling the subscription service with the context token, the
 * request id and the card id. On success the result files are obtained through the base class's
 * GetResultFiles, which uses the file and compression services this handler supplies. A
 * SyncFileReceivedEvent is raised for each file. Any other result code throws.
 */
using System;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Contracts.DataContracts;
using FileHelper = BrataNia.Common.Utils.FileHelper;

namespace BrataNia.Client.Sync.Requests
{
    internal class SubscribeCardRequestHandler : FileResultRequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ISyncFileService _fileService;
        private readonly ICompressionService _compressionService;
        /// <summary>
        /// Nulls are replaced by the default response manager, file service and compression
        /// service.
        /// </summary>
        public SubscribeCardRequestHandler() : this(null, null, null)
        {
        }
        public SubscribeCardRequestHandler(IResponseManager responseManager, ISyncFileService fileService, ICompressionService compressionService)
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
            return request.Header.Action == RequestAction.SubscribeCard;
        }

        /// <summary>
        /// Gets the response manager.
        /// </summary>
        /// <value>The response manager.</value>
        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var subscribeCardRequest = (SubscribeCardRequest)request;
            
            // A new service proxy is created for each request, and the token comes from the
            // current context rather than from the request.
            var result = new ProxyFactory().CreateSubscriptionServiceProxy().SubscribeCard(ContextManager.CurrentContext.Token, request.Header.RequestId,
                subscribeCardRequest.CardId); 
            if (result.Code == ResultCode.Success)
            {
                // The firm id is taken from the request header and passed with the service result
                // to the inherited file retrieval.
                var files = GetResultFiles(subscribeCardRequest.Header.FirmId, result);
                foreach(var file in files)
                {
                    // Files are announced through a domain event instead of being processed here.
                    DomainEvents.RaiseEvent(new SyncFileReceivedEvent(new SyncFile(file, null, true)));    
                }
            }
            else
            {
                // Every non-success code, including not found, ends up as this generic exception.
                throw new Exception(string.Format("subscribe card {0} failed", subscribeCardRequest.CardId));
            }
        }

        /// <summary>
        /// These overrides supply the base class with the services injected through the
        /// constructor.
        /// </summary>
        protected override ISyncFileService FileService
        {
            get { return _fileService; }
        }

        protected override ICompressionService CompressionService
        {
            get { return _compressionService; }
        }
    }
}
