// Stand-in for the Word members the Word add-in (008_JaltaNix) calls (Microsoft.Office.Interop.Word): the file a
// protected view window shows, as its folder and its name.
namespace Microsoft.Office.Interop.Word
{
    public partial class ProtectedViewWindow
    {
        public string SourcePath => System.IO.Path.GetDirectoryName(Document?.FullName ?? "");
        public string SourceName => System.IO.Path.GetFileName(Document?.FullName ?? "");
    }
}
