/*
 * Request for matter document lists; MatterIds converts each request item key to a Guid lazily,
 * again on each enumeration.
 */
using System;
using System.Collections.Generic;
using System.Linq;


namespace BrataNia.Client.Sync.Requests
{
    internal class GetMatterDocListRequest : Request
    {
        public IEnumerable<Guid> MatterIds => RequestItems.ItemKeyList.Select(i => i.GetId<Guid>());
    }
}
