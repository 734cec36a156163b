/*
 * Returns the person list for a card id asynchronously, as person list DTOs.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface ISqlitePersonListService
	{
		Task<List<PersonListDTO>> GetPersonListForCard(string cardId);
	}
}
