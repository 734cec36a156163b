/*
 * Asynchronous contract for reading a table's fields, its API schema as a JSchema, JS paths of
 * merge fields and matter-type hierarchy data, with each call taking an access token as its first
 * argument. Its three matter-type methods have the same signatures as those on IRenraRiaService.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;

namespace ElriZa.Services
{
    public interface IContentService
    {
        Task<JArray> GetTableFields(string accessToken, string tableId, bool includeCardFields);

        Task<JSchema> GetApiSchema(string accessToken, string tableId);

        Task<string> GetJsPathOfMergeField(string accessToken, string tableId, string fieldId, int fileOrder);

        Task<List<string>> GetJsPathsOfMergeFields(string accessToken, JArray fields);

        Task<MatterTypeInfo> GetMatterTypeInfo(string accessToken, string matterTypeId);

        Task<MatterTypeChildrenInfo> GetMatterTypeChildren(string accessToken, string matterTypeId, string state);

        Task<List<MatterTypeInfo>> GetTopLevelMatterTypes(string accessToken, string state);
    }
}
