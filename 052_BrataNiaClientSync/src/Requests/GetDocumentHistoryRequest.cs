/*
 * Document-history request exposing each request item key as a Guid through a lazy projection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetDocumentHistoryRequest
        : Request
    {
        public IEnumerable<Guid> DocumentIdList
        {
            get
            {
                return RequestItems.ItemKeyList.Select(i => i.GetId<Guid>());
            }
        }
    }
}
