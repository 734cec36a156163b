/*
 * A chosen matter with attachment ids, target folder id and document name; AttachmentIds starts
 * null.
 */
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class SelectedMatter
    {
        public string MatterId { get; set; }
        public List<string> AttachmentIds { get; set; }
        public string FolderId { get; set; }
        public string DocumentName { get; set; }
    }
}
