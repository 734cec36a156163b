/*
 * Contract for reacting when a content control has moved within a Document.
 */
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public interface IContentControlFieldMoveService
    {
        void OnMoved(ContentControl cc, Document document);
    }
}
