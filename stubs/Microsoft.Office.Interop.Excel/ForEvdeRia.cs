// Stand-in for Excel's application and workbook events (Microsoft.Office.Interop.Excel) that the Excel add-in (010)
// handles: WorkbookOpen / NewWorkbook / WorkbookDeactivate and the workbook's own Deactivate, raised as the stand-in
// activates a workbook (a workbook activated for the first time was just opened, or created when it has no file yet),
// SheetChange and SendKeys; only the members the add-in calls.
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Excel
{
    public delegate void AppEvents_WorkbookOpenEventHandler(Workbook Wb);
    public delegate void AppEvents_NewWorkbookEventHandler(Workbook Wb);
    public delegate void AppEvents_WorkbookDeactivateEventHandler(Workbook Wb);
    public delegate void AppEvents_SheetChangeEventHandler(object Sh, Range Target);
    public delegate void WorkbookEvents_DeactivateEventHandler();

    public partial class Application
    {
        private readonly HashSet<Workbook> _seen = new HashSet<Workbook>();
        private Workbook _lastActive;
        private bool _hooked;
        private AppEvents_WorkbookOpenEventHandler _workbookOpen;
        private AppEvents_NewWorkbookEventHandler _newWorkbook;
        private AppEvents_WorkbookDeactivateEventHandler _workbookDeactivate;

        public event AppEvents_WorkbookOpenEventHandler WorkbookOpen { add { Hook(); _workbookOpen += value; } remove { _workbookOpen -= value; } }
        public event AppEvents_NewWorkbookEventHandler NewWorkbook { add { Hook(); _newWorkbook += value; } remove { _newWorkbook -= value; } }
        public event AppEvents_WorkbookDeactivateEventHandler WorkbookDeactivate { add { Hook(); _workbookDeactivate += value; } remove { _workbookDeactivate -= value; } }

        /// <summary>Raised by a host that changes cells as the user would.</summary>
        public event AppEvents_SheetChangeEventHandler SheetChange;

        public void RaiseSheetChange(Worksheet sheet, Range target) { if (EnableEvents) SheetChange?.Invoke(sheet, target); }

        /// <summary>The stand-in has no keyboard: keys sent to it are dropped.</summary>
        public void SendKeys(object Keys, object Wait = null) { }

        // Runs before the add-in's own WorkbookActivate handler when the add-in subscribes to these events first.
        private void Hook()
        {
            if (_hooked) return;
            _hooked = true;
            WorkbookActivate += wb =>
            {
                if (_lastActive != null && _lastActive != wb && Workbooks.Items.Contains(_lastActive) && EnableEvents)
                {
                    _workbookDeactivate?.Invoke(_lastActive);
                    _lastActive.RaiseDeactivate();
                }
                _lastActive = wb;
                if (!_seen.Add(wb) || !EnableEvents) return;
                if (System.IO.Path.IsPathRooted(wb.FullName)) _workbookOpen?.Invoke(wb);
                else _newWorkbook?.Invoke(wb);
            };
        }
    }

    public partial class Workbook
    {
        public event WorkbookEvents_DeactivateEventHandler Deactivate;

        internal void RaiseDeactivate() => Deactivate?.Invoke();
    }
}
