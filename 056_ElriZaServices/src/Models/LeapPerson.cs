using ElriZa.Services.DI;
using ElriZa.Services.Utils;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;

namespace ElriZa.Services.Models;

using ElriZa.Services.Contracts;

/// <summary>
/// Wraps a person record loaded from its XML file.
/// </summary>
public class LeapPerson
{
    private string _personId = null!;

    public XElement PersonXML { get; set; } = null!;

    /// <summary>
    /// Every part is joined with a space even when missing, so absent parts leave extra spaces.
    /// </summary>
    public string Description => 
        PersonXML?.Element("Salutation")?.Value + " " + 
        PersonXML?.Element("FirstName")?.Value + " " + 
        PersonXML?.Element("LastName")?.Value + " " + 
        PersonXML?.Element("NameSuffix")?.Value;

    public string PersonId => _personId;

    /// <summary>
    /// Null-conditional here, unlike the card, because PersonXML stays null when the file does not
    /// exist.
    /// </summary>
    public List<string> EmailAddresses => CardUtil.ExtractEmailAddressFromCardsPersons(this.PersonXML?.Element("WebAddresses")?.Elements());

    public LeapPerson(string recordId)
    {
        var leapPathService = ServiceLocator.Resolve<ILeapPathService>();

            _personId = recordId;

            var filePath = leapPathService.PersonRecordXMLPath(recordId);

            // In situations where thirdpersons like executors and trustees are involved,
            // person records are not available for each one of them.
            // For such cases we need to skip over by just returning the object
            if (File.Exists(filePath))
            {
            PersonXML = XMLUtil.LoadXMLFile(filePath);
            }
        
    }
}
