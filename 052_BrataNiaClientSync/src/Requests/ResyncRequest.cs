/*
 * Request whose FirmId is read from the FirmId element of the raw request XML.
 */
using System;
using BrataNia.Common.Xml;


namespace BrataNia.Client.Sync.Requests
{
    class ResyncRequest : Request
    {
        public Guid FirmId
        {
            get { return rxml.Get<Guid>("FirmId"); }
        }
    }
}
