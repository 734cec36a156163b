/*
 * Request queue that exposes a RequestFilter predicate; HasMoreInQueue lets callers check before
 * calling Dequeue.
 */
using System;

namespace BrataNia.Client.Sync.Requests
{
    public interface IRequestQueue
    {
        Predicate<Request> RequestFilter { get; }
        Request Dequeue();
        void Enqueue(Request request);
        bool HasMoreInQueue();
    }
}
