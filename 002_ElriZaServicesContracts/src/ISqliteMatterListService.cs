/*
 * Returns the matter list asynchronously; the call takes no filter arguments.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface ISqliteMatterListService
	{
		Task<List<MatterListDTO>> GetMatterList();
	}
}
