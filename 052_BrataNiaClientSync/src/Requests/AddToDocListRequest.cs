/*
 * Exposes the request's item keys as document Guids, projected lazily from the item key list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToDocListRequest : Request
  {
    public IEnumerable<Guid> DocumentIdList
    {
      get
      {
        return RequestItems.ItemKeyList.Select(i=>i.GetId<Guid>());
      }
    }
  }
}
