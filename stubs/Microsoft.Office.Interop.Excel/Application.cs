// Stand-in for Excel's Application and Workbooks (Microsoft.Office.Interop.Excel): an in-memory Excel that
// CreateObject("Excel.Application") or new Application() makes; only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlReferenceStyle { xlA1 = 1 }
    public enum XlWindowState { xlMinimized = -4140, xlNormal = -4143 }
    public enum XlProtectedViewCloseReason { xlProtectedViewCloseNormal = 0 }

    public delegate void AppEvents_WorkbookBeforeSaveEventHandler(Workbook Wb, bool SaveAsUI, ref bool Cancel);
    public delegate void AppEvents_WorkbookBeforeCloseEventHandler(Workbook Wb, ref bool Cancel);
    public delegate void AppEvents_WorkbookActivateEventHandler(Workbook Wb);
    public delegate void AppEvents_ProtectedViewWindowOpenEventHandler(ProtectedViewWindow Pvw);
    public delegate void AppEvents_ProtectedViewWindowBeforeCloseEventHandler(ProtectedViewWindow Pvw, XlProtectedViewCloseReason Reason, ref bool Cancel);

    /// <summary>A file opened read-only in protected view.</summary>
    public partial class ProtectedViewWindow
    {
        internal ProtectedViewWindow(string path) { SourcePath = System.IO.Path.GetDirectoryName(path); SourceName = System.IO.Path.GetFileName(path); }
        public string SourcePath { get; }
        public string SourceName { get; }
    }

    [ProgId("Excel.Application")]
    public partial class Application
    {
        public Application() { Workbooks = new Workbooks(this); }

        public Workbooks Workbooks { get; }
        public bool Visible { get; set; }
        public bool Interactive { get; set; } = true;
        public bool ScreenUpdating { get; set; } = true;
        public bool EnableEvents { get; set; } = true;
        public bool DisplayAlerts { get; set; } = true;
        public object StatusBar { get; set; } = false;
        public XlWindowState WindowState { get; set; } = XlWindowState.xlNormal;
        public Workbook ActiveWorkbook { get; internal set; }
        public Microsoft.Office.Core.LanguageSettings LanguageSettings { get; } = new Microsoft.Office.Core.LanguageSettings();
        public Worksheet ActiveSheet => ActiveWorkbook?.ActiveSheet as Worksheet;
        public Range ActiveCell => ActiveSheet?.Selected?.Cells[1, 1];

        /// <summary>The selected cells of the active sheet (Excel gives them as object).</summary>
        public object Selection => ActiveSheet?.Selected;

        /// <summary>A reference such as "A1", "'Sheet 1'!$A$1:$B$2" or a workbook name.</summary>
        public Range Range(object Cell1, object Cell2 = null) => ActiveWorkbook.Resolve(Convert.ToString(Cell1));

        public event AppEvents_WorkbookBeforeSaveEventHandler WorkbookBeforeSave;
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        public event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        public event AppEvents_ProtectedViewWindowOpenEventHandler ProtectedViewWindowOpen;
        public event AppEvents_ProtectedViewWindowBeforeCloseEventHandler ProtectedViewWindowBeforeClose;

        internal void Activate(Workbook wb) { ActiveWorkbook = wb; WorkbookActivate?.Invoke(wb); }

        internal bool RaiseBeforeSave(Workbook wb, bool saveAsUI)
        {
            bool cancel = false;
            if (EnableEvents) WorkbookBeforeSave?.Invoke(wb, saveAsUI, ref cancel);
            return !cancel;
        }

        internal bool RaiseBeforeClose(Workbook wb)
        {
            bool cancel = false;
            if (EnableEvents) WorkbookBeforeClose?.Invoke(wb, ref cancel);
            return !cancel;
        }

        public void Quit()
        {
            foreach (var wb in Workbooks.Items.ToList()) wb.Close(false);
        }
    }

    public partial class Workbooks : IEnumerable
    {
        private readonly Application _app;
        internal readonly List<Workbook> Items = new List<Workbook>();
        private int _untitled;

        internal Workbooks(Application app) { _app = app; }

        public int Count => Items.Count;

        public Workbook this[object Index] => Index is string name
            ? Items.First(w => string.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase))
            : Items[Convert.ToInt32(Index) - 1];

        public Workbook Add(object Template = null)
        {
            var wb = new Workbook(_app, "Book" + (++_untitled));
            wb.Worksheets.Add();
            Items.Add(wb);
            _app.Activate(wb);
            return wb;
        }

        /// <summary>Opens a file a test or try made: a workbook the stand-in saved, or a CSV sheet.</summary>
        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null, object Password = null,
            object WriteResPassword = null, object IgnoreReadOnlyRecommended = null, object Origin = null, object Delimiter = null,
            object Editable = null, object Notify = null, object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null)
        {
            var path = Path.GetFullPath(Filename);
            if (!File.Exists(path)) throw new COMException("Sorry, we couldn't find " + path + ".");
            var wb = new Workbook(_app, path);
            WorkbookFile.Read(wb, path);
            Items.Add(wb);
            _app.Activate(wb);
            return wb;
        }

        internal void Closed(Workbook wb)
        {
            Items.Remove(wb);
            if (_app.ActiveWorkbook == wb) _app.ActiveWorkbook = Items.LastOrDefault();
        }

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }
}
