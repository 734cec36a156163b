/*
 * Handles a move-search-to-matter action in two steps. First it removes the search from the source
 * matter's local document list, then it asks the sync command service to move the search to the
 * target matter. Null constructor arguments fall back to the default command service, the file
 * matter repository and the file response manager.
 */
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using System;

namespace BrataNia.Client.Sync.Requests
{
    internal class MoveSearchToMatterRequestHandler : BrataNia.Client.Sync.Requests.RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ISyncCommandService _commandService;
        private readonly IMatterRepository _matterRepository;

        public MoveSearchToMatterRequestHandler() : this(null, null, null)
        {
        }

        public MoveSearchToMatterRequestHandler(ISyncCommandService commandService, IMatterRepository matterRepository, IResponseManager responseManager)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _commandService = commandService ?? new SyncCommandService();
            _matterRepository = matterRepository ?? new FileMatterRepository();
        }

        public override bool CanHandle(Request request)
        {
            // Matches on the header action rather than the type. A request with this action that
            // is not a MoveSearchToMatterRequest therefore fails the cast in HandleRequest.
            return request.Header.Action == RequestAction.MoveSearchToMatter;
        }

        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        protected override void HandleRequest(Request request)
        {
            var moveSearchToMatterRequest = (MoveSearchToMatterRequest)request;
            // Local removal runs first. If the command then throws, the search is already gone
            // from the source list.
            DeleteFromOriginalMatterDocList(moveSearchToMatterRequest.FromMatterId, moveSearchToMatterRequest.SearchId);
            _commandService.MoveSearchToMatter(moveSearchToMatterRequest.SearchId, moveSearchToMatterRequest.ToMatterId);
        }

        private void DeleteFromOriginalMatterDocList(Guid matterId, Guid searchId)
        {
            _matterRepository.RemoveFromDocList(matterId, searchId);
        }
    }
}
