/*
 * Exposes the request's item keys as search GUIDs, each parsed by GetId<Guid> again every time the
 * sequence is enumerated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    class GetSearchRequest : Request
    {
        public IEnumerable<Guid> RequestedSearchGuidList
        {
            get
            {
                return RequestItems.ItemKeyList.Select(i => i.GetId<Guid>());
            }
        }
    }
}
