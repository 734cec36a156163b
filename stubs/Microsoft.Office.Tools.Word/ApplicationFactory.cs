// Stand-in for VSTO's Word factory (Microsoft.Office.Tools.Word): what a host hands a Word add-in: the Word application
// the add-in runs in.
namespace Microsoft.Office.Tools.Word
{
    public partial class ApplicationFactory : Microsoft.Office.Tools.Factory
    {
        public ApplicationFactory(Microsoft.Office.Interop.Word.Application application) : base(application) { }
    }
}
