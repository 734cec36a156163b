/*
 * Matter-scoped card queries: each method takes a matter id and yields either typed lists (person
 * cards, matter card list DTOs) or a card list as an XElement.
 */
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace ElriZa.Services.Contracts
{
    public interface ICardService
    {
        Task<List<TableCardInfo>> GetPersonCardList(string matterId);

        Task<XElement> CreateCardList(string matterId);

        Task<List<MatterCardListDTO>> GetMatterCardListInfo(string matterId);

        Task<XElement> CreateCardListFromMatterCards(string matterId);
    }
}
