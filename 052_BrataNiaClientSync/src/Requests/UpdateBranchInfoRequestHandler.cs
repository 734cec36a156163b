/*
 * Handles UpdateBranchInfo requests. It loads the branch info list from the local repository,
 * finds the branch named by the request's BranchId and passes it to the data service's
 * SyncBranchInfo. It throws when the request is of the wrong type or the branch is not in the
 * list.
 */
using System;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class UpdateBranchInfoRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ICommonLeapDataRepository _repository;
        private readonly ISyncDataService _dataService;

        /// <summary>
        /// Nulls fall back to the file response manager, the file-based repository and the default
        /// data service.
        /// </summary>
        public UpdateBranchInfoRequestHandler()
            : this(null, null, null)
        {
        }

        public UpdateBranchInfoRequestHandler(IResponseManager responseManager, ICommonLeapDataRepository repository, ISyncDataService dataService)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _repository = repository ?? new FileCommonLeapDataRepository();
            _dataService = dataService ?? new SyncDataService();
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
            return request.Header.Action == RequestAction.UpdateBranchInfo;
        }

        /// <summary>
        /// Gets the response manager.
        /// </summary>
        /// <value>The response manager.</value>
        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        protected override void HandleRequest(Request request)
        {
            // The as-cast yields null for any other request type, which becomes an
            // InvalidOperationException that names the action instead of an InvalidCastException.
            var updateBranchInfoRequest = request as UpdateBranchInfoRequest;
            if (updateBranchInfoRequest == null) throw new InvalidOperationException("UpdateBranchInfoRequestHandler cannot handle request of type " + request.Header.Action);

            // The whole branch list is read from the repository on each request.
            var branchInfoList = _repository.FindBranchInfoList();

            BranchInfo branchInfo = branchInfoList.GetBranchInfo(updateBranchInfoRequest.BranchId);
            // An unknown id stops the handler before anything is sent to the data service.
            if (branchInfo == null) throw new Exception("Cannot find branch whose id = " + updateBranchInfoRequest.BranchId);
            _dataService.SyncBranchInfo(branchInfo);
        }
    }
}
