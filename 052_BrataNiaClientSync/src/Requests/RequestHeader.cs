/*
 * Request header fields and their XML form, which Request.ReadHeader reads back.
 */
using System;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Requests
{
    public class RequestHeader
    {
        public Guid InstanceId { get; set; }
        public Guid UserId { get; set; }
        public RequestAction Action { get; set; }
        public DateTime RequestDate { get; set; }
        public Guid RequestId { get; set; }
        public Guid FirmId { get; set; }

        public XElement ToXml()
        {
            // Action is written by enum name and RequestDate in the universal sortable "u"
            // pattern, which appends Z without converting the value to UTC.
            return new XElement("Request",
                                new XAttribute("Action", Action),
                                new XElement("RequestId", RequestId),
                                new XElement("InstanceGuid", InstanceId),
                                new XElement("UserId", UserId),
                                new XElement("FirmId", FirmId),
                                new XElement("RequestDate", RequestDate.ToString("u"))
                );
        }
    }
}
