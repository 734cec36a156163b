/*
 * Restart request that carries a run mode and an async-rebuild flag as RunMode and AsyncRebuild
 * child elements, read from and written to the request XML.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class RestartSyncServiceRequest : Request
    {
        public string RunMode { get; private set; }
        public bool AsyncRebuild { get; private set; }

        protected override void ReadOtherInfo(XElement requestXml)
        {
            RunMode = requestXml.Get<string>("RunMode");
            AsyncRebuild = requestXml.Get<bool>("AsyncRebuild");

            base.ReadOtherInfo(requestXml);
        }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            requestXml.Add(new XElement("RunMode", RunMode));
            requestXml.Add(new XElement("AsyncRebuild", AsyncRebuild));

            // Own fields are handled before the base class's, so the RunMode and AsyncRebuild
            // elements come before whatever the base adds.
            base.AttachOtherInfoXml(requestXml);
        }
    }
}
