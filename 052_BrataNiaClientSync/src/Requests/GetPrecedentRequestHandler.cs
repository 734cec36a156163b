/*
 * Fetches each requested precedent by its string id from the sync data service, using the current
 * context's token and the request id, and saves each one to the precedent repository. Null
 * constructor arguments fall back to the default data service, the file response manager and the
 * file precedent repository.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetPrecedentRequestHandler
        : BrataNia.Client.Sync.Requests.RequestHandler
    {
        private readonly ISyncDataService _dataService;
        private readonly IResponseManager _responseManager;
        private readonly IPrecedentRepository _precedentRepository;

        public GetPrecedentRequestHandler()
            : this(null, null, null)
        {
        }

        public GetPrecedentRequestHandler(IResponseManager responseManager, IPrecedentRepository precedentRepository, ISyncDataService dataService)
        {
            _dataService = dataService ?? new SyncDataService();
            _responseManager = responseManager ?? new FileResponseManager();
            _precedentRepository = precedentRepository ?? new FilePrecedentRepository();
        }

        public override bool CanHandle(Request request)
        {
            return request.GetType() == typeof(GetPrecedentRequest);
        }

        protected override IResponseManager ResponseManager
        {
            get { return this._responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            // The token is read once, before the cast, and shared by every fetch in the loop.
            var token = ContextManager.CurrentContext.Token;

            var getPrecedentRequest = (GetPrecedentRequest)request;
            // Each precedent is saved before the next is fetched. An exception stops the loop with
            // earlier precedents already saved, and an empty id list makes no calls.
            foreach (var precedentId in getPrecedentRequest.RequestedPrecedentIdList)
            {
                var precedent = _dataService.GetPrecedent(token, precedentId, getPrecedentRequest.Header.RequestId);
                _precedentRepository.SavePrecedent(precedent);
            }
        }
    }
}
