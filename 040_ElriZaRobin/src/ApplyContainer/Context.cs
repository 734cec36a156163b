/*
 * Carries the active Word document and a window title for the apply-container dialog's view
 * models.
 */
using Microsoft.Office.Interop.Word;
using Prism.Mvvm;

namespace ElriZa.Robin.ApplyContainer
{
    public class Context : IContext
    {
        #region Properties
        public Document CurrentDocument { get; set; }
        public string WindowTitle { get; set; }

        #endregion Properties
    }
}
