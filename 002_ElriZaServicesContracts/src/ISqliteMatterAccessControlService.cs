/*
 * Returns lists of additional allowed staff ids keyed by matter id, asynchronously.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface ISqliteMatterAccessControlService
	{
		Task<Dictionary<string, List<string>>> GetAllowedAdditionalStaffIdsByMatterId();
	}
}
