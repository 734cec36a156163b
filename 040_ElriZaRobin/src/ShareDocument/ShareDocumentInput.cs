/*
 * Input for the share-document window: the token, identifiers, environment, region and base URL
 * used to build the embedded share page address.
 */
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.ShareDocument
{
    public class ShareDocumentInput : WindowInputBase
    {
        public string AuthToken { get; set; }
        public string MatterId { get; set; }
        public string DocumentId { get; set; }
        public string Environment { get; set; }
        public string Region { get; set; }
        public string ObvoLioShareScreenUrl { get; set; }
    }
}
