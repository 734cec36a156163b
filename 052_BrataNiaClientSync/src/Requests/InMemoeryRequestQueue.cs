/*
 * Keeps pending requests in a dictionary keyed by request id and hands them out lowest Priority
 * first. Enqueue ignores a request whose id is already queued and then applies the optional
 * filter; a null filter accepts every request.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
    class InMemoeryRequestQueue : IRequestQueue
    {
        private readonly IDictionary<Guid, Request> _queue;
        private readonly Predicate<Request> _requestFilter;

        public InMemoeryRequestQueue() : this(null)
        {
        }
        public InMemoeryRequestQueue(Predicate<Request> requestFilter)
        {
            _queue = new Dictionary<Guid, Request>();
            _requestFilter = requestFilter;
        }

        public Predicate<Request> RequestFilter
        {
            get { return _requestFilter; }
        }

        public bool HasMoreInQueue()
        {
            return _queue.Count > 0;
        }

        public void Enqueue(Request request)
        {
            // The first request queued under an id wins. A later request with the same id is
            // dropped, not swapped in.
            if (_queue.ContainsKey(request.Header.RequestId))
            {
                return;
            }
            if (RequestFilter != null && !RequestFilter(request))
                return;

            _queue[request.Header.RequestId] = request;
        }

        public Request Dequeue()
        {
            // The order is ascending: priorities 3, 1 and 2 yield the priority 1 request. An empty
            // queue returns null.
            var request = _queue.Values.OrderBy(r => r.Priority).FirstOrDefault();
            if (request != null)
            {
                _queue.Remove(request.Header.RequestId);
            }
            return request;
        }
    }
}
