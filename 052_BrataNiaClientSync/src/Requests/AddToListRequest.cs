/*
 * Turns a generic add-to-list request XML into the concrete request type named by the Type
 * attribute of its RequestItems element.
 */
using System;
using System.Xml.Linq;

using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
  internal class AddToListRequest : Request
  {
    protected override Request FromXml(XElement requestXml)
    {
      // The type is lower-cased before matching, so "Document", "document" and "DOCUMENT" all
      // select the document request.
      var itemType = XmlHelper.GetAttr<string>(XmlHelper.Find(requestXml, "RequestItems"), "Type").ToLower();
      switch (itemType)
      {
        case "document":
          return new AddToDocListRequest().LoadFromXml(requestXml);
        case "search":
          return new AddSearchToDocListRequest().LoadFromXml(requestXml);
        case "matter":
          return new AddToMatterListRequest().LoadFromXml(requestXml);
        case "customprecedent":
          return new AddToCustomPrecedentListRequest().LoadFromXml(requestXml);
        case "card":
          return new AddToCardListRequest().LoadFromXml(requestXml);
        case "person":
          return new AddToPersonListRequest().LoadFromXml(requestXml);
        case "local_precedent":
          return new AddToLocalPrecedentChangeListRequest().LoadFromXml(requestXml);
        case "appointment":
          return new AddToAppointmentListRequest().LoadFromXml(requestXml);
        case "task":
          return new AddToTaskListRequest().LoadFromXml(requestXml);
        // An unknown type, e.g. "invoice", raises BadRequestException whose message ends with that
        // lower-cased value.
        default:
          throw new BadRequestException("unknown add to list request " + itemType);
      
      }
    }
}
}
