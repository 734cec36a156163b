/*
 * Delete-search request whose SearchIdList lazily reads each request item key as a Guid on every
 * enumeration.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
    internal class DeleteSearchRequest : Request
    {
        public IEnumerable<Guid> SearchIdList
        {
            get
            {
                return from sid in this.RequestItems.ItemKeyList
                       select sid.GetId<Guid>();
            }
        }
    }
}
