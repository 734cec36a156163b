/*
 * Exposes a content-app request's item keys as Guids and reuses its item type string as the file
 * extension of each archive.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
    class GetContentAppRequest : Request
    {
        public IEnumerable<Guid> RequestedContentAppGuidList => RequestItems.ItemKeyList.Select(i => i.GetId<Guid>());
        public string FileExtension => RequestItems.ItemType;

        public GetContentAppRequest() : base()
        {

        }
    }
}
