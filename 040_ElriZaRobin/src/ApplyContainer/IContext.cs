/*
 * Shared state naming the Word document to act on and the window title.
 */
using Microsoft.Office.Interop.Word;

namespace ElriZa.Robin.ApplyContainer
{
    public interface IContext
    {
        Document CurrentDocument { get; set; }
        string WindowTitle { get; set; }
    }
}
