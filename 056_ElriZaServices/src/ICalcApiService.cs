/*
 * Async contract for calculation API calls, each taking an access token: evaluating paths or field
 * definitions in an IContext with JSON parameters, listing a matter's tables, and getting JS paths
 * for field definitions.
 */
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public interface ICalcApiService
    {
        Task<string> EvaluatePath(string accessToken, string path, IContext context, JObject parameters);
        /// <summary>
        /// objectId is optional and defaults to null.
        /// </summary>
        Task<PathResult<JToken>[]> EvaluatePaths(string accessToken, string[] oPaths, IContext context, JObject parameters, string objectId = null);

        Task<FieldResult<JToken>> EvaluateField(string accessToken, FieldDefinition field, IContext context, JObject parameters);
        Task<FieldResult<JToken>[]> EvaluateFields(string accessToken, FieldDefinition[] fields, IContext context, JObject parameters);

        Task<JArray> GetMatterTables(string accessToken, string matterId, bool includeFields);

        Task<string> GetJsPath(string accessToken, FieldDefinition field);
        Task<string[]> GetJsPaths(string accessToken, FieldDefinition[] fields);
    }
}
