/*
 * Handles a request that adds documents to the doc list of the matter each belongs to. For every
 * document Guid it loads the document, reads its matter Guid and passes both to the matter
 * repository.
 */
using System;

using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToDocListRequestHandler : RequestHandler
  {
    private readonly IMatterRepository _matterRepository;
    private readonly IDocumentRepository _docRepository;
    private readonly IResponseManager _responseManager;

    public AddToDocListRequestHandler()
      : this(null, null, null)
    { }

    public AddToDocListRequestHandler(IMatterRepository matterRepository, IDocumentRepository docRepository,
      IResponseManager responseManager)
    {
      _matterRepository = matterRepository ?? RepositoryFactory.GetFactory().Create<IMatterRepository>();
      _docRepository = docRepository ?? RepositoryFactory.GetFactory().Create<IDocumentRepository>();
      _responseManager = responseManager ?? new FileResponseManager();
    }

    public override bool CanHandle(Request request)
    {
      // Matching is by header action and the exact, case-sensitive item type "Document", not by
      // request class; HandleRequest then casts the request to AddToDocListRequest.
      return request.Header.Action == RequestAction.AddToList && request.RequestItems.ItemType == "Document";
    }

    protected override void HandleRequest(Request request)
    {
      foreach (var itemKey in ((AddToDocListRequest)request).DocumentIdList)
      {
        AddToDocList(itemKey);
      }
    }

    /// <summary>
    /// The matter is taken from the document itself, so the request needs to carry only document
    /// ids.
    /// </summary>
    private void AddToDocList(Guid docGuid)
    {
      var doc = _docRepository.Find(docGuid);
      var matterGuid = doc.GetMatterGuid();
      _matterRepository.AddToDocList(matterGuid, doc);
    }

    protected override IResponseManager ResponseManager
    {
      get { return _responseManager; }
    }
  }
}
