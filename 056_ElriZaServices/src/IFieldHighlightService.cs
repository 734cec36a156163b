/*
 * Contract for highlighting fields in a Word document: a single content control, all fields
 * through a document provider, or a bookmark, with overloads for AlbeRel and LeapTableField data.
 * Filler can be added to or removed from a document, or added into AlbeRel or table field XML
 * strings.
 */
using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public interface IFieldHighlightService
    {
        void HighlightField(ContentControl cc);
        void HighlightAllFields(IWordDocumentProvider documentProvider);
        void UnhighlightAllFields(IWordDocumentProvider documentProvider);
        void AddFiller(IWordDocumentProvider documentProvider);
        void RemoveFiller(IWordDocumentProvider documentProvider);
        void HighlightField(IWordDocumentProvider documentProvider, ContentControl cc, AlbeRel field);
        void HighlightField(IWordDocumentProvider documentProvider, ContentControl cc, LeapTableField tableField);
        string AddFillerInAlbeRels(string xml);
        string AddFillerInTableFields(string xml);
        void SetFieldHighLight(Bookmark bookmark, bool applyHighlight);
    }
}
