/*
 * Downloads the document list of each matter named in a GetMatterDocListRequest and stores it
 * locally. For each matter id in turn, the sync data service returns one XML payload. Its
 * Documents part becomes the matter's saved document list, and its optional Folders part goes to
 * the matter repository. Each search in it is stored in the search repository and also merged into
 * that document list. Matters are handled one after another, so a failure stops the remaining
 * ones.
 */
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetMatterDocListRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ISyncDataService _dataService;
        private readonly IMatterRepository _matterRepo;
        private readonly ISearchRepository _searchRepo;
        private readonly ILog _log;

        /// <summary>
        /// Null for every dependency makes the main constructor create the default file-backed and
        /// service implementations.
        /// </summary>
        public GetMatterDocListRequestHandler() : this(null, null, null, null)
        {
        }

        public GetMatterDocListRequestHandler(IResponseManager responseManager, ISyncDataService dataService,
            IMatterRepository matterRepo, ISearchRepository searchRepo)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _dataService = dataService ?? new SyncDataService();
            _matterRepo = matterRepo ?? new FileMatterRepository();
            _searchRepo = searchRepo ?? new FileSearchRepository();
            _log = LogManager.GetLogger("GetMatterDocListRequestHandler");
        }

        public override bool CanHandle(Request request)
        {
            // Exact type comparison: a subclass of GetMatterDocListRequest is not accepted, even
            // though it would pass the cast below.
            return request.GetType() == typeof(GetMatterDocListRequest);
        }

        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            GetMatterDocListRequest req = (GetMatterDocListRequest)request;
            var token = ContextManager.CurrentContext.Token;

            // Each matter is fetched and stored completely before the next one, and every call
            // passes the same request id.
            foreach (var matterId in req.MatterIds)
            {
                var data = _dataService.GetMatterDocList(token, matterId, req.Header.RequestId);
                _log.Debug($"Downloaded matter doc list for matter {matterId}");

                // Checked-in documents
                var documentsXml = data.Find("Documents");
                var matterDocList = new MatterDocList(matterId);
                // The list is saved from the Documents XML before searches are merged into this
                // same object through AddOrReplace.
                matterDocList.Save(documentsXml);

                // Folders
                var folderXml = data.Find("Folders");
                // A payload without a Folders element leads to no folder save for this matter.
                if (folderXml != null)
                {
                    var matterDocFolder = new MatterDocFolder(folderXml);
                    _matterRepo.SaveMatterDocFolder(matterDocFolder);
                }

                // Searches
                foreach (var searchXml in data.FindMany("Searches/Search"))
                {
                    var so = new SearchOrder(searchXml);
                    _searchRepo.SaveSearchOrder(so);
                    matterDocList.AddOrReplace(MatterDocListEntry.FromSearchOrder(so));
                }

                _log.Debug($"Matter doc list OK for matter {matterId}");
            }
        }
    }
}
