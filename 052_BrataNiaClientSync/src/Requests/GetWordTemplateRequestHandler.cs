/*
 * Handles GetWordTemplateRequest by taking each versioned request item's id as a template name.
 * For each name it fetches that template's XML from the sync data service with the current
 * context's token, then saves it as a WordTemplate through the repository. Items are processed one
 * at a time in request order.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetWordTemplateRequestHandler : BrataNia.Client.Sync.Requests.RequestHandler
    {
        private readonly ISyncDataService _dataService;
        private readonly IResponseManager _responseManager;
        private readonly IWordTemplateRepository _repo;

        public GetWordTemplateRequestHandler() : this(null, null, null)
        {
        }

        public GetWordTemplateRequestHandler(IResponseManager responseManager, ISyncDataService dataService, IWordTemplateRepository repo)
        {
            _dataService = dataService ?? new SyncDataService();
            _responseManager = responseManager ?? new FileResponseManager();
            _repo = repo ?? new FileWordTemplateRepository();
        }

        public override bool CanHandle(Request request)
        {
            // Uses is, so subclasses of GetWordTemplateRequest also match.
            return request is GetWordTemplateRequest;
        }

        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        protected override void HandleRequest(Request request)
        {
            var wordTemplateRequest = (GetWordTemplateRequest)request;
            var versionedWordTemplateRequestItems = wordTemplateRequest.VersionedKeys();
            // The context is read once, and its token is reused for every item.
            var runtime = ContextManager.CurrentContext;
            // An exception while fetching or saving one template stops the loop. Templates saved
            // before it stay saved.
            foreach (var requestItem in versionedWordTemplateRequestItems)
            {
                var templateName = requestItem.GetId<string>();
                var wordTemplateXml = _dataService.GetWordTemplate(runtime.Token, templateName);
                _repo.SaveWordTemplate(new WordTemplate(wordTemplateXml));
            }
        }
    }
}
