/*
 * Returns table info for a matter id asynchronously.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface ITableListService
	{
		Task<List<TableInfo>> GetTables(string matterId);
	}
}
