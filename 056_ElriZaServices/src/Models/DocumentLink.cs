/*
 * Two data holders: a named link URL, and link details whose Type, Action and MatterDescription
 * start with fixed defaults, so they are not null unless a caller sets them so.
 */
namespace ElriZa.Services.Models
{
    public class DocumentLink
    {
        public string LinkName { get; set; }
        public string LinkUrl { get; set; }
    }

    public class DocumentLinkDetails
    {
        public string Type { get; set; } = "Document";
        public string Action { get; set; } = "Open_Documents";
        public string DocName { get; set; }
        public string DocType { get; set; }
        public string DocumentId { get; set; }
        public string MatterId { get; set; }
        public string MatterDescription { get; set; } = "";
    }
}
