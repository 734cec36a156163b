// Stand-in for Office's ribbon and language interfaces and shared enumerations (Microsoft.Office.Core): what the
// add-ins' ribbon callbacks receive and what they ask the host; only the members the parts call.
using System.Globalization;

namespace Microsoft.Office.Core
{
    public interface IRibbonControl
    {
        string Id { get; }
        object Context { get; }
        string Tag { get; }
    }

    public interface IRibbonUI
    {
        void Invalidate();
        void InvalidateControl(string ControlID);
    }

    public interface IRibbonExtensibility
    {
        string GetCustomUI(string RibbonID);
    }

    public enum MsoAppLanguageID { msoLanguageIDUI = 2 }

    /// <summary>The host's languages: the culture the process runs in.</summary>
    public partial class LanguageSettings
    {
        public int this[MsoAppLanguageID id] => CultureInfo.CurrentUICulture.LCID;
        public int LanguageID(MsoAppLanguageID id) => this[id];
    }
}

namespace Microsoft.Office.Core
{
    public enum RibbonControlSize { RibbonControlSizeLarge = 1 }
}

namespace Microsoft.Office.Core
{
    public enum MsoTriState { msoFalse = 0, msoTrue = -1 }
    public enum MsoAutoShapeType { msoShapeRectangle = 1 }
}
