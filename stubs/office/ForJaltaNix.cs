// Stand-in for the ribbon members the Word add-in (008_JaltaNix) calls (Microsoft.Office.Core): switching the
// ribbon's selected tab, by the add-in's own tab id or by a built-in tab's idMso. Given as extension methods so that
// IRibbonUI (which hosts implement) keeps its members; the tab last selected is kept for the host to read.
namespace Microsoft.Office.Core
{
    public static class RibbonUITabs
    {
        /// <summary>The id of the tab last activated (an idMso is kept with "mso:" before it).</summary>
        public static string SelectedTab { get; private set; }

        public static void ActivateTab(this IRibbonUI ribbonUI, string ControlID) => SelectedTab = ControlID;
        public static void ActivateTabMso(this IRibbonUI ribbonUI, string ControlID) => SelectedTab = "mso:" + ControlID;
    }
}
