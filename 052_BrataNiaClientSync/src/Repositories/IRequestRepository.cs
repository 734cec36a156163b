/*
 * Internal source of pending requests, each deleted by its Guid.
 */
using System;
using System.Collections.Generic;
using BrataNia.Client.Sync.Requests;

namespace BrataNia.Client.Sync.Repositories
{
    interface IRequestRepository : IRepository
    {
        IEnumerable<Request> GetPendingRequests();
        void Delete(Guid requestId);
    }
}
