/*
 * Contract for applying a container Document to a Document, plus steps that create a temp file,
 * build bookmark content data and fill container bookmarks from a string dictionary.
 */
using Microsoft.Office.Interop.Word;
using System.Collections.Generic;

namespace ElriZa.Services
{
    public interface IApplyContainerService
    {
        void ApplyContainer(Document document, Document container, bool isWordBill);
        string CreateApplyContainerTempFile(Document document);
        string CreateApplyContainerBookmarkContentData(Document document);
        void ReplaceBookmarkContents(Document container, Dictionary<string, string> bookmarkContentsDictionary);
    }
}
