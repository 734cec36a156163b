/*
 * Base for sync requests that are read from and written to XML. LoadFromXml keeps the raw element,
 * then reads the header, any subclass-specific data and the item list, in that order. ToXml writes
 * them back in the same order under the header's Request element. Subclasses extend the format by
 * overriding ReadOtherInfo and AttachOtherInfoXml together.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    public abstract class Request
    {
        /// <summary>
        /// Raw request element kept by FromXml so subclasses can read fields that the base does not
        /// parse.
        /// </summary>
        protected XElement rxml;

        public RequestHeader Header { get; protected set; }
        public RequestItemList RequestItems { get; set; }
        public int Priority { get; set; }

        public Request LoadFromXml(XElement requestXml)
        {
            return FromXml(requestXml);
        }

        protected virtual Request FromXml(XElement requestXml)
        {
            rxml = requestXml;

            ReadHeader(requestXml);
            ReadOtherInfo(requestXml);
            ReadRequestItems(requestXml);

            return this;
        }

        protected virtual void ReadHeader(XElement requestXml)
        {
            try
            {
                // Action is an attribute parsed by enum name; the other fields are child elements,
                // with InstanceId read from InstanceGuid. Only XmlException becomes a
                // BadRequestException, so an unknown action name leaves Enum.Parse's
                // ArgumentException unchanged.
                Header = new RequestHeader
                {
                    Action = (RequestAction)Enum.Parse(typeof(RequestAction), requestXml.GetAttr<string>("Action")),
                    UserId = requestXml.Get<Guid>("UserId"),
                    FirmId = requestXml.Get<Guid>("FirmId"),
                    RequestDate = requestXml.Get<DateTime>("RequestDate"),
                    InstanceId = requestXml.Get<Guid>("InstanceGuid"),
                    RequestId = requestXml.Get<Guid>("RequestId")
                };
            }
            catch (System.Xml.XmlException ex)
            {
                throw new BadRequestException(ex.Message, ex);
            }
        }

        protected virtual void ReadOtherInfo(XElement requestXml)
        {
        }

        protected virtual void AttachOtherInfoXml(XElement requestXml)
        {
           
        }

        protected virtual void ReadRequestItems(XElement requestXml)
        {
            var itemsXml = requestXml.Element("RequestItems");
            // Without a RequestItems element, RequestItems keeps its current value, which is null
            // for a freshly created request.
            if (itemsXml == null)
                return;

            try
            {
                RequestItems = new RequestItemList
                {
                    ItemKeyList = itemsXml.Elements("RequestItem")
                                          .Select(e => new
                                          {
                                              e,
                                              Id = e.GetAttr<String>("Id")
                                          })
                                          .Select(a => new
                                          {
                                              a,
                                              ver = a.e.GetOptional<long>("Version")
                                          })
                                          .Select(a => a.ver !=0  ? ( new VersionedRequestItem(a.a.e) as RequestItem ): new RequestItem(a.a.e)),
                    ItemType = itemsXml.GetAttr<string>("Type")
                };
            }
            catch (System.Xml.XmlException ex)
            {
                throw new BadRequestException("bad request", ex);
            }
        }

        public virtual XElement ToXml()
        {
            var requestXml = Header.ToXml();
            AttachOtherInfoXml(requestXml);
            
            if (RequestItems != null)
            {
                requestXml.Add(RequestItems.ToXml());
            }

            return requestXml;
        }
    }
}
