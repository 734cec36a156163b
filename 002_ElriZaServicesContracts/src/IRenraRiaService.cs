/*
 * Contract for reading snippets, tables, fields and matter-type data. Initialize takes a project
 * id and returns nothing, while every other call is async and takes an auth or access token first.
 * Table lookups can work from a matter type, an explicit id list or a TablesQueryRequest.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ElriZa.Services.Contracts.Models;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services.Contracts
{
    public interface IRenraRiaService
    {
        void Initialize(string projectId);

        Task<List<JavaScriptSnippet>> GetAll(string authToken);

        /// <summary>
        /// state defaults to null in this method and in GetAllMatterSchemeTableIds, so callers may
        /// omit it.
        /// </summary>
        Task<List<ILeapTable>> GetAllMatterSchemeTables(string authToken, string matterTypeId, string state = null);

        Task<List<string>> GetAllMatterSchemeTableIds(string authToken, string matterTypeId, string state = null);

        Task<List<ILeapTable>> GetAllTables(string authToken, List<string> tableIds);

        /// <summary>
        /// basedOnCard defaults to false here, in GetTableWithFields and in GetFields, so callers
        /// that omit it get the non-card lookup flag.
        /// </summary>
        Task<ILeapTable> GetTable(string authToken, string tableId, bool basedOnCard = false);
        
        Task<ILeapTable> GetTableWithFields(string authToken, string tableId, bool basedOnCard = false);

        Task<List<IAlbeRel>> GetFields(string authToken, string tableId, bool basedOnCard = false);

        Task<MatterTypeChildrenInfo> GetMatterTypeChildren(string accessToken, string matterTypeId, string state);

        Task<MatterTypeInfo> GetMatterTypeInfo(string accessToken, string matterTypeId);

        Task<List<MatterTypeInfo>> GetTopLevelMatterTypes(string accessToken, string state);

        Task<List<ILeapTable>> TablesQuery(string authToken, TablesQueryRequest request);
    }
}
