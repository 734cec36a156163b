/*
 * Builds the XML form of a sync response: action and result as attributes, then request id, date,
 * current network status, the requesting user and any extension elements.
 */
using System;
using System.Xml.Linq;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Requests;


namespace BrataNia.Client.Sync.Responses
{
  public class Response
  {
    public Guid RequestId { get; set; }

    public RequestAction Action { get; set; }

    public RequestActionResult Result { get; set; }

    public Request Request { get; set; }

    public DateTime ResponseDate { get; set; }

    public XElement ExtensionData { get; set; }

    public XElement ToXml()
    {
      // The "u" pattern writes yyyy-MM-dd HH:mm:ssZ and does not convert the value to UTC first.
      var root = new XElement("Response",
          new XAttribute("RequestAction", Action),
          new XAttribute("ActionResult", Result),
          new XElement("RequestId", RequestId),
          new XElement("ResponseDate", ResponseDate.ToString("u")),
          new XElement("NetworkStatus", DomainEvents.isNetworkAvailable ? "Online" : "Offline"));
      if (Request != null)
      {
        root.Add(new XElement("UserId", Request.Header.UserId));
      }

      if (ExtensionData != null)
      {
        // Only the children of ExtensionData are appended, so its own wrapper element does not
        // appear in the output.
        root.Add(ExtensionData.Elements());
      }

      return root;
    }
  }
}
