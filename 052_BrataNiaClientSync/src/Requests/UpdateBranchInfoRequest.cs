/*
 * A request that carries the id of a branch whose information should be synced. Reading it
 * requires a non-blank BranchId element that parses to a non-empty Guid; otherwise a
 * BadRequestException is thrown. Both reading and writing go on to the base implementation after
 * the branch id.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class UpdateBranchInfoRequest : Request
    {
        /// <summary>
        /// Gets the branch id.
        /// </summary>
        /// <value>The branch id.</value>
        public Guid BranchId { get; private set; }

        protected override void ReadOtherInfo(XElement requestXml)
        {
            var idXml = XmlHelper.Find(requestXml, "BranchId");
            // A missing or whitespace-only element is rejected before parsing, with its own
            // message.
            if (idXml == null || string.IsNullOrWhiteSpace(idXml.Value))  
                throw new BadRequestException("BranchId is empty or missing");
            BranchId = XmlHelper.Get<Guid>(requestXml, "BranchId");
            // A well-formed value equal to Guid.Empty is rejected too, so BranchId always holds a
            // real id once reading succeeds.
            if (BranchId == Guid.Empty) throw new BadRequestException("UpdateBranchInfo request must not have empty branch id");

            base.ReadOtherInfo(requestXml);
        }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            requestXml.Add(new XElement("BranchId", BranchId));
            base.AttachOtherInfoXml(requestXml);
        }
    }
}
