/*
 * Context for the delete dialog: window title, document type, and whether a delete reason is
 * forced.
 */
namespace ElriZa.Robin.DeleteDocument
{
    public interface IContext
    {
        string WindowTitle { get; set; }

        DocumentType DocumentType { get; set; }

        bool ForceDeleteReason { get; set; }
    }
}
