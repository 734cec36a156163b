/*
 * Stores pending requests in a set that treats requests with the same header id as one, so adding
 * an id again is ignored. Only requests the optional filter admits are stored, and the lowest
 * Priority is dequeued first.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
    class RequestQueue : IRequestQueue
    {
        private readonly HashSet<Request> _queue;

        public RequestQueue() : this(null)
        {
        }

        public RequestQueue(Predicate<Request> filter)
        {
            _queue = new HashSet<Request>(new RequestComparer());
            RequestFilter = filter;
        }

        public Predicate<Request> RequestFilter { get; private set; }

        public Request Dequeue()
        {
            // Ties in Priority come out in the set's enumeration order, which HashSet does not
            // define. An empty set gives null.
            var request = _queue.AsQueryable().OrderBy(r => r.Priority).FirstOrDefault();
            if (request != null)
            {
                _queue.Remove(request);
            }
            return request;
        }

        public void Enqueue(Request request)
        {
            if (RequestFilter != null && !RequestFilter(request))
                return;
            _queue.Add(request);
        }

        public bool HasMoreInQueue()
        {
            return _queue.Count > 0;
        }
    }
}
