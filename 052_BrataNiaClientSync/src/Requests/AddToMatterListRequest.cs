/*
 * Exposes the request's item keys as matter Guids, projected lazily from the item key list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToMatterListRequest : Request
  {
    public IEnumerable<Guid> MatterIdList
    {
      get
      {
        return RequestItems.ItemKeyList.Select(i => i.GetId<Guid>());
      }
    }
  }
}
