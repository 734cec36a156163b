/*
 * A request that carries the id of a matter to subscribe to. ReadOtherInfo parses MatterId from a
 * MatterId child element, and AttachOtherInfoXml writes the same element back, so the id is kept
 * when the request is saved and read again.
 */
using System;
using System.Xml.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using FileHelper = BrataNia.Common.Utils.FileHelper;

namespace BrataNia.Client.Sync.Requests
{
    internal class SubscribeMatterRequest : Request
    {
        protected override void ReadOtherInfo(XElement requestXml)
        {
            MatterId = XmlHelper.Get<Guid>(requestXml, "MatterId");
        }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            requestXml.Add(new XElement("MatterId", MatterId));
        }

        /// <summary>
        /// Gets the matter id.
        /// </summary>
        /// <value>The matter id.</value>
        public Guid MatterId { get; private set; }
    }
}
