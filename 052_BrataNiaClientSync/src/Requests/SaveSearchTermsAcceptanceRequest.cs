/*
 * A request whose accepting instance id comes from the header's InstanceId.
 */
using System;
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class SaveSearchTermsAcceptanceRequest : Request
    {
        public Guid InstanceAcceptedSearchTerms  
        {
            get { return Header.InstanceId; }
        }
    }
}
