/*
 * Reads the table list and a table version string, both asynchronously.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface ISqliteTableListService
	{
		Task<List<TableListDTO>> GetTableList();

		Task<string> GetTableVersion();
	}
}
