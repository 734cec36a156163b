/*
 * Wraps a Document element from a matter's document list and reads each field from its child
 * elements on every access. Two factories build that element. FromSearchOrder copies selected
 * child elements from a search order as they stand. FromDocument builds a fresh element from a
 * full document, taking identity and version fields from its Version child and logging any
 * exception before rethrowing it. Entries from the two factories carry different sets of children,
 * so some properties suit only one of them.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class MatterDocListEntry : UserData
    {
        public MatterDocListEntry(XElement entryXml) : base(entryXml)
        {
        }

        /// <summary>
        /// Nothing is cached: each getter reads the current XML, so later edits to the element show
        /// through.
        /// </summary>
        public Guid DocumentGuid { get { return XmlHelper.Get<Guid>(Data, "RecordId"); } }

        public string Name { get { return XmlHelper.Get<string>(Data, "Name"); } }

        public string ToFrom { get { return XmlHelper.Get<string>(Data, "ToFrom"); } }

        public string TransferType { get { return XmlHelper.Get<string>(Data, "TransferType"); } }

        public string TransferMode { get { return XmlHelper.Get<string>(Data, "TransferMode"); } }

        public string Type { get { return XmlHelper.Get<string>(Data, "Type"); } }

        public int DeleteCode { get { return XmlHelper.Get<int>(Data, "DeleteCode"); } }

        public DateTime Created { get { return XmlHelper.Get<DateTime>(Data, "Created"); } }

        /// <summary>
        /// DocTypeId and Pin use the optional getter, unlike the properties above them.
        /// </summary>
        public string DocTypeId { get { return XmlHelper.GetOptional<string>(Data, "DocumentTypeId"); } }

        public string Pin { get { return XmlHelper.GetOptional<string>(Data, "Pin"); } }

        public static MatterDocListEntry FromSearchOrder(SearchOrder searchOrder)
        {
            var searchOrderData = searchOrder.Data;
            // Each found element is added whole. LINQ to XML clones content that already has a
            // parent, so the search order's own XML is left in place. A null from Find is ignored
            // by the XElement constructor, so a missing field is simply absent from the entry.
            return new MatterDocListEntry(new XElement("Document"
                , XmlHelper.Find(searchOrderData, "RecordId")
                , XmlHelper.Find(searchOrderData, "OrderId")
                , XmlHelper.Find(searchOrderData, "MatterId")
                , XmlHelper.Find(searchOrderData, "Name")
                , XmlHelper.Find(searchOrderData, "OrderBy")
                , XmlHelper.Find(searchOrderData, "OrderedDate")
                , XmlHelper.Find(searchOrderData, "DateCompleted")
                , XmlHelper.Find(searchOrderData, "Status")
                , XmlHelper.Find(searchOrderData, "DisplayStatus")
                , XmlHelper.Find(searchOrderData, "DeleteCode")
                , XmlHelper.Find(searchOrderData, "Pin")
            ));
        }

        public static MatterDocListEntry FromDocument(Document doc)
        {
            // Precondition: doc must be non-null, checked before any XML is read.
            Arguments.EnsureNotNull(doc, "doc");

            try
            {
            // The modifier falls back to Version/UserId when Version has no ModifiedUserId.
            var modifiedUserId = XmlHelper.GetOptional<string>(doc.Data, "Version/ModifiedUserId")
                                 ?? XmlHelper.Get<string>(doc.Data, "Version/UserId");

            // The guid attribute and the RecordId element both come from Version/RecordId.
            // BaseVersion feeds the ver attribute, read as a long, and the BaseVersion element,
            // read as a string. Optional values that come back null give empty elements.
            // TransferType, TransferMode and StaffInitials are set to an explicit empty string
            // instead.
            return new MatterDocListEntry(new XElement("Document"
                    , new XAttribute("guid", XmlHelper.Get<Guid>(doc.Data, "Version/RecordId"))
                    , new XAttribute("ver", XmlHelper.Get<long>(doc.Data, "Version/BaseVersion"))
                    , new XElement("RecordId", XmlHelper.Get<Guid>(doc.Data, "Version/RecordId"))
                    , new XElement("DeleteCode", XmlHelper.Get<int>(doc.Data, "DeleteCode"))
                    , new XElement("Name", XmlHelper.Get<string>(doc.Data, "Name"))
                    , new XElement("ToFrom", XmlHelper.GetOptional<string>(doc.Data, "ToFrom"))
                    , new XElement("Type", XmlHelper.Get<string>(doc.Data, "Type"))
                    , new XElement("TransferType", XmlHelper.GetOptional<string>(doc.Data, "TransferType") ?? string.Empty)
                    , new XElement("TransferMode", XmlHelper.GetOptional<string>(doc.Data, "TransferMode") ?? string.Empty)
                    , XmlHelper.Find(doc.Data, "Attachments")
                    , new XElement("Created", XmlHelper.Get<string>(doc.Data, "Created"))
                    , new XElement("CreatedByStaffId", XmlHelper.GetOptional<Guid?>(doc.Data, "Version/StaffId"))
                    , new XElement("StaffInitials", XmlHelper.GetOptional<string>(doc.Data, "StaffInitials") ?? string.Empty)
                    , new XElement("ModifiedBy", modifiedUserId)
                    , new XElement("LastModified", XmlHelper.Get<string>(doc.Data, "Version/LastUpdate"))
                    , new XElement("BaseVersion", XmlHelper.Get<string>(doc.Data, "Version/BaseVersion"))
                    , new XElement("DocumentTypeId", XmlHelper.GetOptional<string>(doc.Data, "DocumentTypeId"))
                    , new XElement("CreatedByAppId", XmlHelper.GetOptional<string>(doc.Data, "Version/CreatedByAppId"))
                    , new XElement("ModifiedByAppId", XmlHelper.GetOptional<string>(doc.Data, "Version/ModifiedByAppId"))
                    , new XElement("Pin", XmlHelper.GetOptional<string>(doc.Data, "Pin"))
                ));
            }
            catch (Exception e)
            {
                // The logger is named by a fixed string. The bare throw that follows rethrows the
                // same exception with its stack trace kept.
                log4net.LogManager.GetLogger("MatterDocListEntry").Error(e);
                throw;
            }
        }
    }
}
