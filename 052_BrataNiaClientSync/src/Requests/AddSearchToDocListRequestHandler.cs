/*
 * Handles a request that adds search orders to a matter's document list. Each integer item key is
 * looked up in the search repository, and the found order is added to the doc list of the matter
 * it names. Repositories and the response manager may be injected; any left null come from the
 * repository factory or a file-based response manager.
 */
using log4net;

using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddSearchToDocListRequestHandler : RequestHandler
  {
    private readonly IResponseManager _responseManager;
    private readonly IMatterRepository _matterRepo;
    private readonly ISearchRepository _searchRepo;
    private readonly ILog _log;

    public AddSearchToDocListRequestHandler()
      : this(null, null, null)
    {}

    public AddSearchToDocListRequestHandler(IMatterRepository matterRepository, ISearchRepository searchRepo,
      IResponseManager responseManager)
    {
      _responseManager = responseManager ?? new FileResponseManager();
      _matterRepo = matterRepository ?? RepositoryFactory.GetFactory().Create<IMatterRepository>();
      _searchRepo = searchRepo ?? RepositoryFactory.GetFactory().Create<ISearchRepository>();
      _log = LogManager.GetLogger("AddSearchToDocListRequestHandler");
    }

    public override bool CanHandle(Request request)
    {
      return request is AddSearchToDocListRequest;
    }

    protected override IResponseManager ResponseManager
    {
      get { return _responseManager; }
    }

    protected override void HandleRequest(Request request)
    {
      // Keys are processed in order, and an exception on one key stops the loop; nothing here
      // undoes additions already made for earlier keys.
      foreach (var key in ((AddSearchToDocListRequest)request).RequestItems.ItemKeyList)
      {
        var searchId = key.GetId<int>();
        var searchOrder = _searchRepo.Find(searchId);
        _log.Info(string.Format("add search {0} to {1} doclist", searchId, searchOrder.MatterId));
        _matterRepo.AddToDocList(searchOrder.MatterId, searchOrder);
      }
    }
  }
}
