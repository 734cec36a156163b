// Stand-in for Excel's Application (Microsoft.Office.Interop.Excel): the accessor form of Range that the
// service layer (056) calls, as the interop assembly has it.
namespace Microsoft.Office.Interop.Excel
{
    public partial class Application
    {
        public Range get_Range(object Cell1, object Cell2 = null) => Range(Cell1, Cell2);
    }
}
