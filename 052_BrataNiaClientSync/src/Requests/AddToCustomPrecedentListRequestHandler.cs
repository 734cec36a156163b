/*
 * Handles a request that adds custom precedents to their list by passing each Guid key to the
 * custom precedent repository. Null dependencies fall back to the repository factory and a
 * file-based response manager.
 */
using System;

using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToCustomPrecedentListRequestHandler : RequestHandler
  {
    private readonly ICustomPrecedentRepository _customPrecedentRepository;
    private readonly IResponseManager _responseManager;

    public AddToCustomPrecedentListRequestHandler()
      : this(null, null)
    {}

    public AddToCustomPrecedentListRequestHandler(ICustomPrecedentRepository customPrecedentRepository,
      IResponseManager responseManager)
    {
      this._customPrecedentRepository = customPrecedentRepository ?? RepositoryFactory.GetFactory().Create<ICustomPrecedentRepository>();
      this._responseManager = responseManager ?? new FileResponseManager();
    }

    public override bool CanHandle(Request request)
    {
      // Both the request class and an item type of exactly "CustomPrecedent" must match; this
      // comparison is case-sensitive, unlike the lower-cased type switch in AddToListRequest that
      // builds the request.
      return request is AddToCustomPrecedentListRequest && request.RequestItems.ItemType =="CustomPrecedent";
    }

    protected override void HandleRequest(Request request)
    {
      foreach (Guid key in ((AddToCustomPrecedentListRequest)request).CustomPrecedentGuidList)
      {
        this._customPrecedentRepository.AddToList(key);
      }
    }

    protected override IResponseManager ResponseManager
    {
      get { return this._responseManager; }
    }
  }
}
