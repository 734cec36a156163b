/*
 * Caller's input for the delete dialog, copied onto the context; a delete reason is required
 * unless ForceDeleteReason is set to false.
 */
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.DeleteDocument
{
    public class DeleteDocumentInput : WindowInputBase, IContext
    {
        public DocumentType DocumentType { get; set; }

        public bool ForceDeleteReason { get; set; } = true;
    }
}
