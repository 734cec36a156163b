/*
 * Contract for a bookmark-based field service: it builds a payload from a Word Document for one
 * matter, inserts a bookmark for a field through a document provider, and updates stored bookmark
 * field values.
 */
using ElriZa.Content.Models;
using Microsoft.Office.Interop.Word;
using Bookmark = Microsoft.Office.Interop.Word.Bookmark;

namespace ElriZa.Services.BookmarkField
{
    public interface IAlbeRelBookmarkService
    {
        Pipe2LeapPayload GetBookmarkFieldPayload(Document document, string matterId);
        LeapBookmarkServiceType ServiceType { get; }
        void InsertBookmark(ElriZa.Services.Contracts.IWordDocumentProvider documentProvider, ElriZa.Services.ContentControls.MatterFieldInfo fieldInfo);
        void UpdateBookmarkFieldsValues(ElriZa.Services.Contracts.ITalveRexumentInfo talveRexumentInfo, System.Collections.Generic.IList<LeapBookmarkField> bookmarkFields);
    }
}
