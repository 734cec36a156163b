/*
 * Handles a request that adds local precedent changes to their list. Each base precedent id is
 * looked up in the change repository and the found change is handed back to the same repository
 * for listing. A file-system repository and file response manager are used when none are injected.
 */
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToLocalPrecedentChangeListRequestHandler : RequestHandler
  {
    private readonly ILocalPrecedentChangeRepository _localPrecedentChangeRepository;
    private readonly IResponseManager _responseManager;

    public AddToLocalPrecedentChangeListRequestHandler()
      : this(null, null)
    {}

    public AddToLocalPrecedentChangeListRequestHandler(ILocalPrecedentChangeRepository localPrecedentChangeRepository,
      IResponseManager responseManager)
    {
      _localPrecedentChangeRepository = localPrecedentChangeRepository ?? new FSLocalPrecedentChangeRepository();
      _responseManager = responseManager ?? new FileResponseManager();
    }

    public override bool CanHandle(Request request)
    {
      return request is AddToLocalPrecedentChangeListRequest;
    }

    protected override IResponseManager ResponseManager
    {
      get { return _responseManager; }
    }

    protected override void HandleRequest(Request request)
    {
      // Lookup and add happen per id in key order, so an exception on one id stops the remaining
      // ones.
      foreach (string key in ((AddToLocalPrecedentChangeListRequest)request).BasePrecedentIdList)
      {
        LocalPrecedentChange localPrecedentChange = _localPrecedentChangeRepository.Find(key);
          _localPrecedentChangeRepository.AddToList(localPrecedentChange);
      }
    }
  }
}
