/*
 * Treats two requests as equal when their header request ids match. If either side is null, even
 * both, they are not equal.
 */
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Requests
{
    class RequestComparer : IEqualityComparer<Request>
    {
        public bool Equals(Request x, Request y)
        {
            if (x == null || y == null)
                return false;
            return x.Header.RequestId == y.Header.RequestId;
        }

        public int GetHashCode(Request obj)
        {
            return obj.Header.RequestId.GetHashCode();
        }
    }
}
