/*
 * A request that carries the source and destination file paths for an update. Both must be
 * non-empty when read, or a BadRequestException is thrown. Its ReadHeader override builds the
 * header only from the Action attribute and the RequestDate and RequestId elements, so other
 * header fields keep their default values.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class UpdateNordeDorRequest : Request
    {
        /// <summary>
        /// Gets the source.
        /// </summary>
        /// <value>The source.</value>
        public string Source { get; private set; }

        /// <summary>
        /// Gets the destination.
        /// </summary>
        /// <value>The destination.</value>
        public string Destination { get; private set; }

        protected override void ReadOtherInfo(XElement requestXml)
        {
            // GetOptional plus an explicit check turns both a missing and an empty element into a
            // BadRequestException with a specific message.
            Source = XmlHelper.GetOptional<string>(requestXml, "Source");
            if (string.IsNullOrEmpty(Source)) throw new BadRequestException("UpdateNordeDor request must not have empty source");
            Destination = XmlHelper.GetOptional<string>(requestXml, "Destination");
            if (string.IsNullOrEmpty(Destination)) throw new BadRequestException("UpdateNordeDor request must not have empty destination");

            base.ReadOtherInfo(requestXml);
        }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            // The paths are added before the base fields, matching the order in which
            // ReadOtherInfo reads them.
            requestXml.Add(new XElement("Source", Source));
            requestXml.Add(new XElement("Destination", Destination));

            base.AttachOtherInfoXml(requestXml);
        }

        protected override void ReadHeader(XElement requestXml)
        {
            // Action is read from an attribute and parsed by name; Enum.Parse is case-sensitive
            // here and throws for a name that RequestAction does not define.
            Header = new RequestHeader
            {
                Action = (RequestAction)System.Enum.Parse(typeof(RequestAction), XmlHelper.GetAttr<string>(requestXml, "Action")),
                RequestDate = XmlHelper.Get<System.DateTime>(requestXml, "RequestDate"),
                RequestId = XmlHelper.Get<System.Guid>(requestXml, "RequestId")
            };
        }
    }
}
