/*
 * Internal source of locally stored requests, read as a sequence and deleted one at a time by
 * Guid.
 */
using System;
using System.Collections.Generic;
using BrataNia.Client.Sync.Requests;

namespace BrataNia.Client.Sync.Repositories
{
    interface ILocalRequestRepository : IRepository
    {
        IEnumerable<Request> GetRequests();
        void Delete(Guid requestId);
    }
}
