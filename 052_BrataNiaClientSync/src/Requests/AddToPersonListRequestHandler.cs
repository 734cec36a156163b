/*
 * Handles a request that adds or refreshes person list entries: each person Guid is looked up by
 * global id, turned into a list entry and saved. File-based repository and response manager are
 * used when none are injected.
 */
using System;

using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToPersonListRequestHandler : RequestHandler
  {
    private readonly IResponseManager _responseManager;
    private readonly IPersonRepository _personRepository;

    public AddToPersonListRequestHandler()
      : this(null, null)
    { }

    public AddToPersonListRequestHandler(IResponseManager responseManager, IPersonRepository personRepository)
    {
      _responseManager = responseManager ?? new FileResponseManager();
      _personRepository = personRepository ?? new FilePersonRepository();
    }

    public override bool CanHandle(Request request)
    {
      return request is AddToPersonListRequest;
    }

    protected override IResponseManager ResponseManager
    {
      get { return _responseManager; }
    }

    protected override void HandleRequest(Request request)
    {
      foreach (var key in ((AddToPersonListRequest)request).PersonIdList)
      {
        AddOrUpdatePersonList(key);
      }
    }

    private void AddOrUpdatePersonList(Guid personId)
    {
      var person = _personRepository.FindByGlobalId(personId);
      // A missing person stops the request with an error naming the expected file, '<guid>.xml',
      // so later ids in the request are not processed.
      if (person == null)
        throw new InvalidOperationException(string.Format("update person list failed because the person xml file {0} is missing ", personId + ".xml"));
      var listEntry = PersonListEntry.FromPerson(person);

      _personRepository.SavePersonListEntry(listEntry);
    }
  }
}
