/*
 * Returns the list of required tables as strings.
 */
using System.Collections.Generic;

namespace ElriZa.Services.Contracts
{
	public interface IRequiredTablesService
	{
		List<string> GetRequiredTablesList();
	}
}
