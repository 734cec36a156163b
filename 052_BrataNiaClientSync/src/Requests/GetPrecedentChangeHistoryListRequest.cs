/*
 * PrecedentId reads the first request item's key as a string. First throws when the item list is
 * empty.
 */
using System.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetPrecedentChangeHistoryListRequest
        : Request
    {
        public string PrecedentId
        {
            get
            {
                return this.RequestItems.ItemKeyList.First().GetId<string>();
            }
        }
    }
}
