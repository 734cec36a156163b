/*
 * Handles a request that adds or refreshes card list entries. For each card Guid it loads the card
 * XML, rebuilds its Persons element from the card's person list, and saves a list entry built from
 * the updated XML. File-based repository and response manager are used when none are injected.
 */
using System;
using System.Xml.Linq;

using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Xml;

using log4net;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToCardListRequestHandler : RequestHandler
  {
    private readonly IResponseManager _responseManager;
    private readonly ICardRepository _cardRepository;

    public AddToCardListRequestHandler()
      : this(null, null)
    { }

    public AddToCardListRequestHandler(IResponseManager responseManager, ICardRepository cardRepository)
    {
      _responseManager = responseManager ?? new FileResponseManager();
      _cardRepository = cardRepository ?? new FileCardRepository();
    }

    public override bool CanHandle(Request request)
    {
      return request is AddToCardListRequest;
    }

    protected override IResponseManager ResponseManager
    {
      get { return _responseManager; }
    }

    protected override void HandleRequest(Request request)
    {
      foreach (var key in ((AddToCardListRequest)request).CardIdList)
      {
        AddOrUpdateCardList(key);
      }
    }



    private void AddOrUpdateCardList(Guid cardGuid)
    {
      var card = _cardRepository.Find(cardGuid);
      // A missing card aborts the whole request, with the expected file name, e.g. '<guid>.xml',
      // in the message.
      if (card == null)
        throw new InvalidOperationException(string.Format("card xml file {0} not found", cardGuid + ".xml"));

      var persons = _cardRepository.FindCardPersonList(cardGuid);
      var personElem = XmlHelper.Find(card.Data, "Persons");
      // Any existing Persons element is dropped so the rebuilt one replaces it rather than sitting
      // beside it on a repeated add.
      if (personElem != null) personElem.Remove();

      var personIdList = persons.GetPersonIdList();
      var personXml = new XElement("Persons");
      foreach (var personID in personIdList)
      {
        personXml.Add(new XElement("RecordId", personID));
      }
      LogManager.GetLogger("AddToCardListRequestHandler").Debug("pxml: " + personXml);
      // The new element must be in the card XML before FromCardXml runs so the list entry carries
      // the current person ids.
      card.Data.Add(personXml);

      var listEntry = CardListEntry.FromCardXml(card.Data);

      _cardRepository.SaveCardListEntry(listEntry);
    }
  }
}
