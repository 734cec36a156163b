/*
 * Document request exposing each request item key as a Guid document id, projected lazily on every
 * enumeration.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetDocumentRequest
        : Request
    {
        public IEnumerable<Guid> RequestedDocumentGuidList
        {
            get
            {
                return from i in this.RequestItems.ItemKeyList
                       select i.GetId<Guid>();
            }
        }
    }
}
