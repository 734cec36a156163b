/*
 * Defines a request that carries document ids, and its handler, which removes each found document
 * from the document list of the matter it belongs to. Dependencies passed as null default to a
 * file response manager and to repositories from the repository factory. A document that cannot be
 * found is logged and turns the request into a failure, while the other documents are still
 * removed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using log4net;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Responses;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
    class RemoveFromMatterDocListRequest : Request
    {
        /// <summary>
        /// Each request item's Id attribute is read as a Guid. The sequence is lazy and reads the
        /// items again each time it is enumerated.
        /// </summary>
        public IEnumerable<Guid> DocumentIdList{
            get { return RequestItems.ItemKeyList.Select(i => i.GetId<Guid>()); }
        }
    }


    class RemoveFromMatterDocListRequestHandler : RequestHandler
    {
        private readonly IDocumentRepository _documentRepository;
        private readonly IMatterRepository _matterRepository;
        private readonly IResponseManager _responseManager;

        /// <summary>
        /// Passing nulls makes the other constructor fall back to its default dependencies.
        /// </summary>
        public RemoveFromMatterDocListRequestHandler() : this(null, null, null)
        {
            
        }

        public RemoveFromMatterDocListRequestHandler(IResponseManager responseManager, IMatterRepository matterRepository, IDocumentRepository documentRepository)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _matterRepository= matterRepository ?? RepositoryFactory.GetFactory().Create<IMatterRepository>();
            _documentRepository = documentRepository ?? RepositoryFactory.GetFactory().Create<IDocumentRepository>();
        }
        
        public override bool CanHandle(Request request)
        {
           // Exact type comparison, so a subclass of RemoveFromMatterDocListRequest is not
           // accepted.
           return request.GetType() == typeof(RemoveFromMatterDocListRequest);
        }

        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var removeReq = (RemoveFromMatterDocListRequest)request;

            var documentMissing = false;
            foreach (var documentId in removeReq.DocumentIdList)
            {
                var doc = _documentRepository.Find(documentId);

                // When no document is found there is no matter to look up, so the whole request
                // is answered with a failure after the loop.
                if (doc != null)
                {
                    var matterGuid = doc.GetMatterGuid();

                    // The matter is found through the document itself, so the ids in one request
                    // may touch several matters.
                    _matterRepository.RemoveFromDocList(matterGuid,doc.DocumentGuid);
                }
                else
                {
                    documentMissing = true;

                    LogManager.GetLogger("RemoveFromMatterDocListRequestHandler").Error("document xml " + documentId + ".xml not found.");
                }
            }

            // Throwing makes Handle send one failure response in place of the success response.
            if (documentMissing)
                throw new InvalidOperationException("one or more document xml files of the request not found.");
        }
    }
}
