/*
 * Contract for sending a Response.
 */
using BrataNia.Client.Sync.Responses;

namespace BrataNia.Client.Sync
{
    public interface IResponseManager
    {
        void Send(Response response);
    }
}
