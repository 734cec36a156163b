using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	/// <summary>
	/// Swaps table names for their exact aliases where the rules allow it.
	/// </summary>
	public interface ITableAliasService
	{
		
		/// <summary>
		/// Get a table name/exact-alias dictionary for all tables in the results.
		/// </summary>
		Task<Dictionary<string, string>> GetAllTableNamesAndExactAliases(string matterId);

		/// <summary>
		/// Filter the full table-name/exact-alias collection to leave only those that are suitable for the list of tables in the argument
		/// - applying the general rules when dealing with tables without aliases.
		/// Only adding the name-alias pair when the alias contains a space
		/// Or the alias is not the same as the table name minus its version number 
		/// Or there is no existing name for that alias
		/// Or the exact-alias for the table name is the existing name.
		/// </summary>
		Task<Dictionary<string, string>> GetApplicableAliases(string matterId);

		/// <summary>
		/// Relace the table name with an alias wherever possible.
		/// </summary>
		Task<IEnumerable<ILeapTable>> ReplaceTableNamesWithAliases(IEnumerable<ILeapTable> tableList, string matterId);

		/// <summary>
		/// Relace the table name with an alias wherever possible.
		/// </summary>
		Task<IEnumerable<TableInfo>> ReplaceTableNamesWithAliases(IEnumerable<TableInfo> tableInfoList, string matterId);

		/// <summary>
		/// Relace the table name with an alias wherever possible.
		/// </summary>
		Task<IEnumerable<TableCardInfo>> ReplaceTableNamesWithAliases(IEnumerable<TableCardInfo> tableInfoList, string matterId);
	}
}
