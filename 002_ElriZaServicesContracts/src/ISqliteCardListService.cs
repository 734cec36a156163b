/*
 * Reads a matter's card list asynchronously, given the matter id and a last-write-time string.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface ISqliteCardListService
	{
		Task<List<MatterCardListDTO>> GetMatterCardListForMatter(string matterId, string lastWriteTime);
	}
}
