/*
 * Exposes the request's item keys as custom precedent Guids, projected lazily from the item key
 * list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToCustomPrecedentListRequest : Request
  {
    public IEnumerable<Guid> CustomPrecedentGuidList
    {
      get { return this.RequestItems.ItemKeyList.Select(s => s.GetId<Guid>()); }
    }
  }
}
