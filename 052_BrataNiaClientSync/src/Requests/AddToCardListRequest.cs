/*
 * Exposes the request's item keys as card Guids, projected lazily each time the property is read.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToCardListRequest : Request
  {
    public IEnumerable<Guid> CardIdList
    {
      get { return RequestItems.ItemKeyList.Select(i => i.GetId<Guid>()); }
    }
  }
}
