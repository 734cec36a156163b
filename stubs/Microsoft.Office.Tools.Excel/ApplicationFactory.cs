// Stand-in for VSTO's Excel factory (Microsoft.Office.Tools.Excel): what a host hands a Excel add-in: the Excel application
// the add-in runs in.
namespace Microsoft.Office.Tools.Excel
{
    public partial class ApplicationFactory : Microsoft.Office.Tools.Factory
    {
        public ApplicationFactory(Microsoft.Office.Interop.Excel.Application application) : base(application) { }
    }
}
