/*
 * Watches an Excel workbook's sheet events and raises WorksheetNameChangedEvent with the old and
 * new name when a worksheet has been renamed. The class keeps the last known name of the active
 * sheet as a baseline. Activation resets the baseline, while selection changes and sheet
 * deactivation compare current names against it. The constructor subscribes the handlers and
 * records the starting sheet's name. DetectSheetNameChange is public, so callers can also force a
 * check with the Manual caller.
 */
using Excel = Microsoft.Office.Interop.Excel;

namespace ElriZa.Services
{
    /// <summary>
    /// Create a monitor service for Excel workbooks
    /// </summary>
    public class ExcelWorksheetNameChangedService
    {
        public delegate void WorksheetNameChangedEventHandler(object sender, WorksheetNameChangedEventArgs e);

        private readonly Excel.Workbook _workbook;
        private string m_ActiveSheetPreviousName;
        /// <summary>
        /// Index of the sheet just left. The deactivate handler sets it before the check runs, so
        /// the left sheet can be read back by position.
        /// </summary>
        private int m_DeactivatedSheetIndex;
        private string m_ActiveSheetName;

        public event WorksheetNameChangedEventHandler WorksheetNameChangedEvent;

        public ExcelWorksheetNameChangedService(Excel.Workbook workbook)
        {
            _workbook = workbook;
            _workbook.SheetDeactivate += _workbook_SheetDeactivate;
            _workbook.SheetActivate += _workbook_SheetActivate;
            _workbook.SheetSelectionChange += _workbook_SheetSelectionChange;
            // The sheet active at start is the first baseline.
            DetectSheetNameChange(DetectSheetNameChangeCaller.SheetActivate);
        }

        private void _workbook_SheetDeactivate(object Sh)
        {
            // Chart sheets and other non-worksheets are ignored.
            if (!(Sh is Excel.Worksheet sheet)) return;
            m_DeactivatedSheetIndex = sheet.Index;
            DetectSheetNameChange(DetectSheetNameChangeCaller.SheetDeactivate);
        }

        private void _workbook_SheetActivate(object Sh)
        {
            DetectSheetNameChange(DetectSheetNameChangeCaller.SheetActivate);
        }

        private void _workbook_SheetSelectionChange(object Sh, Excel.Range Target)
        {
            DetectSheetNameChange(DetectSheetNameChangeCaller.SheetSelectionChange);
        }

        /// <summary>
        /// Check for change in the active sheet name
        /// </summary>
        public void DetectSheetNameChange(DetectSheetNameChangeCaller caller)
        {
            Excel.Worksheet activeSheet = _workbook.ActiveSheet as Excel.Worksheet;
            if (activeSheet == null) return;
            switch (caller)
            {
                case DetectSheetNameChangeCaller.SheetDeactivate:
                    // When the active sheet differs from the one just left, the left sheet is
                    // reread by index. If its name no longer matches the baseline, it was renamed
                    // while active. For example, with baseline "Sheet1" and that index now named
                    // "Costs", the event is raised with ("Sheet1", "Costs") and the baseline moves
                    // to the active sheet.
                    if (m_DeactivatedSheetIndex != activeSheet.Index)
                    {
                        Excel.Worksheet currentSheetInfo = (Excel.Worksheet)_workbook.Worksheets[m_DeactivatedSheetIndex];
                        if (currentSheetInfo.Name != m_ActiveSheetPreviousName)
                        {
                            NameChanged(m_ActiveSheetPreviousName, currentSheetInfo.Name);
                            m_ActiveSheetPreviousName = activeSheet.Name;
                        }
                    }
                    break;
                case DetectSheetNameChangeCaller.SheetActivate:
                    // Activation only resets the baseline and never raises the event.
                    m_ActiveSheetPreviousName = activeSheet.Name;
                    m_ActiveSheetName = activeSheet.Name;
                    break;
                case DetectSheetNameChangeCaller.SheetSelectionChange:
                case DetectSheetNameChangeCaller.Manual:
                    m_ActiveSheetName = activeSheet.Name;
                    // A rename of the active sheet is caught at the next selection change. For
                    // example, renaming "Data" to "Input" and then clicking a cell raises ("Data",
                    // "Input") and makes "Input" the new baseline.
                    if (m_ActiveSheetName != m_ActiveSheetPreviousName)
                    {
                        NameChanged(m_ActiveSheetPreviousName, m_ActiveSheetName);
                        m_ActiveSheetPreviousName = m_ActiveSheetName;
                    }
                    break;
            }
        }

        private void NameChanged(string oldName, string newName)
        {
            WorksheetNameChangedEventArgs arg = new WorksheetNameChangedEventArgs
            {
                OldWorksheetName = oldName,
                NewWorksheetName = newName
            };
            // No event is raised when nothing is subscribed.
            WorksheetNameChangedEvent?.Invoke(this, arg);
        }
    }

    /// <summary>
    /// Create class that will be able to pass in and out the event arguments
    /// </summary>
    public class WorksheetNameChangedEventArgs
    {
        public string OldWorksheetName { get; set; }

        public string NewWorksheetName { get; set; }
    }
}
