/*
 * Manages the view of a conditional field bound to a Word ContentControl. InitData supplies its
 * id, name, test, colour and control, and the other members update the test and colour, reset, end
 * editing or track edit state.
 */
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services.Contracts
{
    public interface IConditionalFieldViewManager
    {
        void InitData(string id, string name, string test, WdColor tagColor, ContentControl contentControl, IWordDocumentProvider wordDocumentProvider);

        void UpdateConditionalFieldTestString(string testString, WdColor tagColor);

        void ResetConditionalFieldView(IWordDocumentProvider wordDocumentProvider);

        void EndEditing(string newName = "");

        bool EditView { get; set; }

        string CurrentConditionalFieldId { get; set; }
    }
}
