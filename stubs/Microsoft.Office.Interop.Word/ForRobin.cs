// Stand-in for the Word members the WPF dialogs (040_ElriZaRobin) call (Microsoft.Office.Interop.Word): Documents.Open
// in the by-reference form of Word's interop signature, handed on to the by-value Open.
namespace Microsoft.Office.Interop.Word
{
    public partial class Documents
    {
        public Document Open(ref object FileName, ref object ConfirmConversions, ref object ReadOnly, ref object AddToRecentFiles,
            ref object PasswordDocument, ref object PasswordTemplate, ref object Revert, ref object WritePasswordDocument,
            ref object WritePasswordTemplate, ref object Format, ref object Encoding, ref object Visible,
            ref object OpenAndRepair, ref object DocumentDirection, ref object NoEncodingDialog, ref object XMLTransform)
        {
            return Open(FileName, ConfirmConversions, ReadOnly, AddToRecentFiles, PasswordDocument, PasswordTemplate, Revert,
                WritePasswordDocument, WritePasswordTemplate, Format, Encoding, Visible, OpenAndRepair, DocumentDirection,
                NoEncodingDialog, XMLTransform);
        }
    }
}
