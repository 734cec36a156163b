using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public interface IFieldHighlightService
    {
        void HighlightField(ContentControl cc);
        /// <summary>
        /// Both filler methods take XML text and return the changed text.
        /// </summary>
        string AddFillerInAlbeRels(string xml);
        string AddFillerInTableFields(string xml);
        /// <summary>
        /// applyHighlight false removes the highlight.
        /// </summary>
        void SetFieldHighLight(Bookmark bookmark, bool applyHighlight);
    }
}
