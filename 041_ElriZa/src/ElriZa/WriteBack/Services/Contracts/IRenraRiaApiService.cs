/*
 * Declares schema lookups against an API, each authorised by an access token. It fetches tables by
 * id list, single id or class name, and layouts for a table by matter type and state. It also
 * fetches table fields, field dependencies, critical date schemes and matter types. Several
 * members use dynamic arguments or results, so their shapes are not checked at compile time.
 */
using ElriZa.Core.DTOs;
using ElriZa.WriteBack.DTOs;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services.Contracts
{
	public interface IRenraRiaApiService
	{
		Task<TableQueryDTO[]> GetTables(string accessToken, List<string> tableIds);

		Task<TableDTOV2> GetTable(string accessToken, string tableId);

		Task<TableQueryDTO> GetTableByClassName(string accessToken, string className);

		/// <summary>
		/// Takes the matter state as a string, which matches the nullable State of LayoutDTOV2.
		/// </summary>
		Task<LayoutDTOV2> GetLayout(string accessToken, string tableId, string matterTypeId, string matterState);

		/// <summary>
		/// Field paths are dynamic, so any object shape compiles here.
		/// </summary>
		Task<SchemaApiResponse<TableFieldResult>> GetTableFields(string accessToken, IEnumerable<dynamic> fieldPaths);

		Task<dynamic> GetFieldDependencies(string accessToken, IEnumerable<dynamic> fieldAndTableIds);

		Task<IEnumerable<TableQueryDTO>> Query(string accessToken, IEnumerable<string> tableIds);

		Task<IEnumerable<dynamic>> GetCriticalDatesScheme(string accessToken, string matterTypeId);
        /// <summary>
        /// Has the same signature as IMatterTypeService.GetMatterType.
        /// </summary>
        Task<MatterTypeDTO> GetMatterType(string accessToken, string matterTypeId);
    }
}
