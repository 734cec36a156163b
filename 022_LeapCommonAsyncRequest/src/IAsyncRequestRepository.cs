/*
 * Describes the storage operations for async requests: create a queued request, read it back by
 * id, and later set its status or its JSON result with a status.
 */
using Leap.Common.AsyncRequest.Models;
using System.Threading.Tasks;

namespace Leap.Common.AsyncRequest
{
    public interface IAsyncRequestRepository
    {
        Task<CreateAsyncRequestResponse<T>> CreateAsync<T>(NewAsyncRequest<T> asyncRequest) where T : class;
        Task<AsyncRequest.Models.AsyncRequest> GetAsync(RequestId requestId);
        Task UpdateProcessStatusAsync(RequestId requestId, AsyncRequestProcessStatus status);
        Task SaveResultJsonAsync(RequestId requestId, string resultJson, AsyncRequestProcessStatus status = AsyncRequestProcessStatus.Finished);
    }

    
}
