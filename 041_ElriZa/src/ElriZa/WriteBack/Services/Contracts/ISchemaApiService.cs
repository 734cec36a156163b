using ElriZa.Core.DTOs;
using ElriZa.WriteBack.DTOs;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services.Contracts
{
    public interface ISchemaApiService
    {
        string GetSchemaApiUri(string token);
        Task<IList<TableDTO>> GetTables(string accessToken, IList<string> ids);
        Task<LayoutDTO> GetLayout(string accessToken, string tableId, string matterTypeId, string matterState);
        Task<TableDTO> GetTableByClassName(string accessToken, string className);
        Task<TableDTO> GetTable(string accessToken, string tableId);
        Task<TableDTO[]> GetTables(string accessToken, List<string> tableIds);
        Task<SchemaApiResponse<TableFieldResult>> GetTableFields(string accessToken, IEnumerable<object> fieldPaths);
        Task<dynamic> GetFieldDependencies(string accessToken, IEnumerable<object> fieldAndTableIds);
        Task<IEnumerable<TableDTO>> Query(string accessToken, IEnumerable<string> tableIds);
        Task<IEnumerable<dynamic>> GetCriticalDatesScheme(string accessToken, string matterTypeId);
        Task<MatterTypeDTO> GetMatterType(string accessToken, string matterTypeId);
    }
}
