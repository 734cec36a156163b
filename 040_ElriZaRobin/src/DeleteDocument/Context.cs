/*
 * Settings the delete dialog's view model reads: document type, window title, and whether a delete
 * reason is required.
 */
namespace ElriZa.Robin.DeleteDocument
{
    public class Context : IContext
    {
        public DocumentType DocumentType { get; set; }

        public string WindowTitle { get; set; }

        public bool ForceDeleteReason { get; set; }
    }
}
