/*
 * Carries the Word document that the apply-container window receives as its input context.
 */
using ElriZa.Robin.PrismCommon;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Robin.ApplyContainer
{
    public class ApplyContainerInput : WindowInputBase, IContext
    {
        public Document CurrentDocument { get; set; }
    }
}
