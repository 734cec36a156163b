/*
 * Exposes the request's item keys as base precedent id strings, projected lazily from the item key
 * list.
 */
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToLocalPrecedentChangeListRequest : Request
  {
    public IEnumerable<string> BasePrecedentIdList
    {
      get { return this.RequestItems.ItemKeyList.Select(s => s.GetId<string>()); }
    }
  }
}
