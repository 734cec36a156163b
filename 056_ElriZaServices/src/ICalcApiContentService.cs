/*
 * Async contract that resolves merge-field JS paths, one from a table id, field id and file order,
 * or many from a JArray of fields.
 */
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public interface ICalcApiContentService
    {
        Task<string> GetMergeFieldJsPath(string accessToken, string tableId, string fieldId, int fileOrder);
        Task<List<string>> GetMergeFieldJsPaths(string accessToken, JArray fields);
    }
}
