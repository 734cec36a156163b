/*
 * Internal contract that saves a Response.
 */
using BrataNia.Client.Sync.Responses;

namespace BrataNia.Client.Sync.Repositories
{
    interface IResponseRepository : IRepository
    {
        void Save(Response response);
    }
}
