// Stand-in for Excel's Workbook, Sheets and Names (Microsoft.Office.Interop.Excel): sheets of cells, defined names
// and custom XML parts held in memory; only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public delegate void WorkbookEvents_SheetActivateEventHandler(object Sh);
    public delegate void WorkbookEvents_SheetDeactivateEventHandler(object Sh);
    public delegate void WorkbookEvents_SheetSelectionChangeEventHandler(object Sh, Range Target);
    public delegate void WorkbookEvents_BeforeCloseEventHandler(ref bool Cancel);

    public partial class Workbook
    {
        internal Workbook(Application app, string fullName)
        {
            Application = app;
            FullName = fullName;
            Worksheets = new Sheets(this);
            Names = new Names(this);
            Saved = true;
        }

        public Application Application { get; }
        public string FullName { get; private set; }
        public string Name => System.IO.Path.GetFileName(FullName);
        public string Path => System.IO.Path.GetDirectoryName(FullName) ?? "";
        public bool Saved { get; set; }
        public Sheets Worksheets { get; }
        public Names Names { get; }
        public CustomXMLParts CustomXMLParts { get; } = new CustomXMLParts();
        internal Worksheet Active;
        public object ActiveSheet => Active;

        public event WorkbookEvents_SheetActivateEventHandler SheetActivate;
        public event WorkbookEvents_SheetDeactivateEventHandler SheetDeactivate;
        public event WorkbookEvents_SheetSelectionChangeEventHandler SheetSelectionChange;
        public event WorkbookEvents_BeforeCloseEventHandler BeforeClose;

        internal void Activate(Worksheet sheet)
        {
            if (Active == sheet) return;
            var old = Active;
            Active = sheet;
            if (old != null && Application.EnableEvents) SheetDeactivate?.Invoke(old);
            if (Application.EnableEvents) SheetActivate?.Invoke(sheet);
        }

        internal void Selected(Worksheet sheet, Range target) { if (Application.EnableEvents) SheetSelectionChange?.Invoke(sheet, target); }

        /// <summary>Finds a reference ("Sheet1!$A$1", "A1:B2" on the active sheet) or a defined name.</summary>
        internal Range Resolve(string reference)
        {
            reference = reference.TrimStart('=');
            var name = Names.Items.FirstOrDefault(n => string.Equals(n.Name, reference, StringComparison.OrdinalIgnoreCase));
            if (name != null) return name.RefersToRange;
            var sheet = Active;
            int bang = reference.LastIndexOf('!');
            if (bang >= 0)
            {
                var sheetName = reference.Substring(0, bang).Trim('\'');
                sheet = Worksheets.Items.FirstOrDefault(s => s.Name == sheetName) ?? throw new System.Runtime.InteropServices.COMException("No sheet " + sheetName);
                reference = reference.Substring(bang + 1);
            }
            return sheet.Range[reference];
        }

        public void Save()
        {
            if (!System.IO.Path.IsPathRooted(FullName)) throw new InvalidOperationException("The workbook has no file yet: use SaveAs.");
            SaveAs(FullName);
        }

        public void SaveAs(object Filename = null, object FileFormat = null, object Password = null, object WriteResPassword = null,
            object ReadOnlyRecommended = null, object CreateBackup = null, object AccessMode = null, object ConflictResolution = null,
            object AddToMru = null, object TextCodepage = null, object TextVisualLayout = null, object Local = null)
        {
            if (!Application.RaiseBeforeSave(this, false)) return;
            var path = System.IO.Path.GetFullPath(Convert.ToString(Filename ?? FullName));
            WorkbookFile.Write(this, path);
            FullName = path;
            Saved = true;
        }

        public void SaveCopyAs(object Filename) => WorkbookFile.Write(this, System.IO.Path.GetFullPath(Convert.ToString(Filename)));

        /// <summary>The stand-in has no printer.</summary>
        public void PrintOut(object From = null, object To = null, object Copies = null, object Preview = null, object ActivePrinter = null,
            object PrintToFile = null, object Collate = null, object PrToFileName = null, object IgnorePrintAreas = null) { }

        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
        {
            if (!Application.RaiseBeforeClose(this)) return;
            bool cancel = false;
            if (Application.EnableEvents) BeforeClose?.Invoke(ref cancel);
            if (cancel) return;
            if (SaveChanges is bool save && save && !Saved) SaveAs(Filename ?? FullName);
            Application.Workbooks.Closed(this);
        }

        public void Activate() => Application.Activate(this);
    }

    public partial class Sheets : IEnumerable
    {
        private readonly Workbook _wb;
        internal readonly List<Worksheet> Items = new List<Worksheet>();

        internal Sheets(Workbook wb) { _wb = wb; }

        public int Count => Items.Count;

        public object this[object Index] => Index is string name
            ? Items.First(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            : Items[Convert.ToInt32(Index) - 1];

        public object Add(object Before = null, object After = null, object Count = null, object Type = null)
        {
            int n = 1;
            while (Items.Any(s => s.Name == "Sheet" + n)) n++;
            var sheet = new Worksheet(_wb, "Sheet" + n);
            Items.Add(sheet);
            _wb.Activate(sheet);
            return sheet;
        }

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    public partial class Names : IEnumerable
    {
        private readonly Workbook _wb;
        internal readonly List<Name> Items = new List<Name>();

        internal Names(Workbook wb) { _wb = wb; }

        public int Count => Items.Count;

        public Name this[object Index] => Index is string name
            ? Items.First(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
            : Items[Convert.ToInt32(Index) - 1];

        public Name Add(object Name = null, object RefersTo = null, object Visible = null, object MacroType = null, object ShortcutKey = null,
            object Category = null, object NameLocal = null, object RefersToLocal = null, object CategoryLocal = null, object RefersToR1C1 = null,
            object RefersToR1C1Local = null)
        {
            var name = Convert.ToString(Name ?? NameLocal);
            Items.RemoveAll(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase));
            var refersTo = Convert.ToString(RefersTo ?? RefersToLocal ?? "");
            var created = new DefinedName(_wb, name, refersTo.StartsWith("=") ? refersTo : "=\"" + refersTo + "\"") { Visible = !(Visible is bool v) || v };
            Items.Add(created);
            _wb.Saved = false;
            return created;
        }

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    /// <summary>A defined name (an interface, as in Excel, since it has a member called Name).</summary>
    public interface Name
    {
        string Name { get; set; }
        string RefersTo { get; set; }
        string Value { get; set; }
        bool Visible { get; set; }
        Range RefersToRange { get; }
        void Delete();
    }

    /// <summary>A defined name: its formula (=Sheet1!$A$1 or a constant such as ="text").</summary>
    internal partial class DefinedName : Name
    {
        private readonly Workbook _wb;
        internal DefinedName(Workbook wb, string name, string refersTo) { _wb = wb; Name = name; RefersTo = refersTo; }

        public string Name { get; set; }
        public string RefersTo { get; set; }
        public string Value { get => RefersTo; set => RefersTo = value; }
        public bool Visible { get; set; } = true;

        /// <summary>The cells the name refers to; a name that refers to no cells fails as in Excel.</summary>
        public Range RefersToRange
        {
            get
            {
                var formula = RefersTo.TrimStart('=');
                if (formula.IndexOf('!') < 0 || formula.StartsWith("\"")) throw new System.Runtime.InteropServices.COMException("The name does not refer to a range.");
                return _wb.Resolve(formula);
            }
        }

        public void Delete() => _wb.Names.Items.Remove(this);
        public override string ToString() => RefersTo;
    }
}
