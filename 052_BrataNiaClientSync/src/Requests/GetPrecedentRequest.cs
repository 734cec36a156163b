/*
 * Precedent request exposing each request item key as a string precedent id through a lazy
 * projection.
 */
using System.Collections.Generic;
using System.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetPrecedentRequest
        : Request
    {
        public IEnumerable<string> RequestedPrecedentIdList
        {
            get
            {
                return from i in this.RequestItems.ItemKeyList
                       select i.GetId<string>();
            }
        }
    }
}
