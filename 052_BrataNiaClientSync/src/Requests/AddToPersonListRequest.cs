/*
 * Exposes the request's item keys as person Guids, projected lazily from the item key list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToPersonListRequest : Request
  {
    public IEnumerable<Guid> PersonIdList
    {
      get { return RequestItems.ItemKeyList.Select(i => i.GetId<Guid>()); }
    }
  }
}
