/*
 * Represents a card loaded from its record XML file, together with the persons linked to it. The
 * constructor resolves the path and person services through ServiceLocator, loads CardXML, then
 * fills Persons once from the SQLite person list. That list is not refreshed afterwards.
 * Description and EmailAddresses read CardXML again on each access.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;

namespace ElriZa.Services.Models;

public class LeapCard
{
    private readonly ILeapPathService _leapPathService;
    private readonly ISqlitePersonListService _sqlitePersonListService;
    private readonly ILogger _logger;
    private readonly string _cardId = null!;

    private List<LeapPerson> _persons = new List<LeapPerson>();

    /// <summary>
    /// Create a LeapCard based on a card's record id
    /// </summary>
    /// <param name="recordId">The card's record id</param>
    public LeapCard(string recordId)
    {
        _logger = LoggerFactory.Create<LeapCard>();
        _leapPathService = ServiceLocator.Resolve<ILeapPathService>();
        _sqlitePersonListService = ServiceLocator.Resolve<ISqlitePersonListService>();
        _cardId = recordId;

        var filePath = _leapPathService.CardRecordXMLPath(recordId);

        CardXML = XMLUtil.LoadXMLFile(filePath);

        ProcessPersons();
    }

    /// <summary>
    /// Gets or sets the <c>XElement</c> of the card.
    /// </summary>
    public XElement CardXML { get; set; } = null!;


    public string Description => CardXML.Element("Description")?.Value!;

    public List<string> EmailAddresses
    {
        get
        {
            // Throws NullReferenceException if the card XML has no WebAddresses element.
            return CardUtil.ExtractEmailAddressFromCardsPersons(CardXML.Element("WebAddresses")!.Elements());
        }
    }

    /// <summary>
    /// Gets the card's id.
    /// </summary>
    public string CardId => _cardId;

    public List<LeapPerson> Persons => _persons;

    private void ProcessPersons()
    {
        try
        {
            // Waits synchronously on the lookup. Any failure, including one thrown by a LeapPerson
            // constructor, is logged and leaves Persons holding whatever was added before it.
            var cardPeople = _sqlitePersonListService.GetPersonListForCard(_cardId).Result;

            if (cardPeople != null && cardPeople.Any())
            {
                foreach (PersonListDTO person in cardPeople)
                {
                    // Grab all person id's for the card
                    if (!string.IsNullOrWhiteSpace(person.PersonId))
                    {
                        // LeapPerson loads the person's record XML only when that file exists, so
                        // an entry can have a null PersonXML.
                        _persons.Add(new LeapPerson(person.PersonId));
                    }
            }
        } 
        }
        catch (Exception ex)
        {
            _logger.Error(ex);
        }
    }
}
