/*
 * Exposes the request's item keys as table ids, read by GetId<string> again on each enumeration.
 */
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
    class GetTableRequest : Request
    {
        public IEnumerable<string> RequestedTableIdList
        {
            get
            {
                return RequestItems.ItemKeyList.Select(i => i.GetId<string>());
            }
        }
    }
}
