/*
 * Async write-back contract, each call taking a token and session id: set a matter value, or
 * create, update, batch-update or delete a definable table.
 */
using ElriZa.WriteBack.DTOs;
using Newtonsoft.Json.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services.Interfaces
{
    public interface IMatterWriteBackService
    {
        Task SetValue(string token, string sessionId, UpdateMatterValueRequest updateRequest);
        /// <summary>
        /// Only this call returns data, as a JObject.
        /// </summary>
        Task<JObject> NewDefinableTable(string token, string sessionId, NewDefinableTableRequest newRequest);
        Task UpdateDefinableTable(string token, string sessionId, UpdateDefinableTableRequest updateRequest);
        Task UpdateDefinableTableBatch(string token, string sessionId, UpdateDefinableTableBatchRequest updateDisplayBatchRequest);
        Task DeleteDefinableTable(string token, string sessionId, string matterId, string objectId);
    }
}
