/*
 * Handles a request that adds matters to the matter list. Each matter Guid is loaded together with
 * its cards from the matter repository, and the result is stored through the matter list
 * repository. Dependencies left null come from the repository factory or a file-based response
 * manager.
 */
using System;

using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToMatterListRequestHandler : RequestHandler
  {
    private readonly IMatterRepository _matterRepository;
    private readonly IMatterListRepository _matterListRepository;
    private readonly IResponseManager _responseManager;

    public AddToMatterListRequestHandler()
      : this(null, null, null)
    {}

    public AddToMatterListRequestHandler(IMatterRepository matterRepository,
      IMatterListRepository matterListRepository,IResponseManager responseManager)
    {
      _matterRepository = matterRepository ?? RepositoryFactory.GetFactory().Create<IMatterRepository>();
      _matterListRepository = matterListRepository ?? RepositoryFactory.GetFactory().Create<IMatterListRepository>();
      _responseManager = responseManager ?? new FileResponseManager();
    }
    public override bool CanHandle(Request request)
    {
      // Selection uses the header action and the exact item type "Matter"; HandleRequest then
      // casts the request to AddToMatterListRequest.
      return request.Header.Action == RequestAction.AddToList && request.RequestItems.ItemType == "Matter";
    }

    protected override void HandleRequest(Request request)
    {
      foreach (var key in ((AddToMatterListRequest) request).MatterIdList)
      {
        var matter = _matterRepository.FindMatterWithCards(key);
        _matterListRepository.AddToMatterList(matter);
      }
    }

    protected override IResponseManager ResponseManager
    {
      get { return _responseManager; }
    }
  }
}
