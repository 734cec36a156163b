using System.Xml.Linq;
using ElriZa.Services.Models;

namespace ElriZa.Services.Interfaces
{
    public interface IDocumentLinkService
    {
        /// <summary>
        /// documentGuid picks one document out of a document list.
        /// </summary>
        DocumentLink GetDocumentLinkFromDocList(XElement documentXML, string documentGuid, string matterId);
        DocumentLink GetDocumentLink(XElement documentXML, string matterId);
    }
}
