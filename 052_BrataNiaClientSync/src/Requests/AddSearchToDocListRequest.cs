/*
 * Exposes the request's item keys as integer search order ids, projected lazily each time the
 * property is read.
 */
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddSearchToDocListRequest : Request
  {
    public IEnumerable<int> SearchOrderIdList
    {
      get { return this.RequestItems.ItemKeyList.Select(i => i.GetId<int>()); }
    }
  }
}
