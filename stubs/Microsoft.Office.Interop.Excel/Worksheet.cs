// Stand-in for Excel's Worksheet and Range (Microsoft.Office.Interop.Excel): a sheet's cell values held in memory and
// rectangular ranges over them; only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    public partial class Worksheet
    {
        internal readonly Dictionary<(int Row, int Column), object> Values = new Dictionary<(int, int), object>();
        internal Range Selected;

        internal Worksheet(Workbook wb, string name)
        {
            Parent = wb;
            Name = name;
            Selected = new Range(this, 1, 1, 1, 1);
        }

        public Workbook Parent { get; }
        public string Name { get; set; }
        public int Index => Parent.Worksheets.Items.IndexOf(this) + 1;
        internal bool Protected;
        public Range Cells => new Range(this, 1, 1, 1048576, 16384);
        public RangeIndexer Range => new RangeIndexer(this);

        public void Activate() => Parent.Activate(this);

        public void Protect(object Password = null, object DrawingObjects = null, object Contents = null, object Scenarios = null,
            object UserInterfaceOnly = null)
        {
            Protected = true;
        }
    }

    /// <summary>Worksheet.Range["A1"] / Range["A1", "B2"].</summary>
    public partial class RangeIndexer
    {
        private readonly Worksheet _sheet;
        internal RangeIndexer(Worksheet sheet) { _sheet = sheet; }

        public Range this[object Cell1, object Cell2 = null]
        {
            get
            {
                var a = Excel.Range.Parse(_sheet, Convert.ToString(Cell1));
                if (Cell2 == null) return a;
                var b = Cell2 as Range ?? Excel.Range.Parse(_sheet, Convert.ToString(Cell2));
                return new Range(_sheet, Math.Min(a.Row, b.Row), Math.Min(a.Column, b.Column), Math.Max(a.LastRow, b.LastRow), Math.Max(a.LastColumn, b.LastColumn));
            }
        }
    }

    public partial class Range : IEnumerable
    {
        private readonly Worksheet _sheet;
        internal readonly int LastRow, LastColumn;

        internal Range(Worksheet sheet, int row, int column, int lastRow, int lastColumn)
        {
            _sheet = sheet;
            Row = row;
            Column = column;
            LastRow = lastRow;
            LastColumn = lastColumn;
        }

        internal static Range Parse(Worksheet sheet, string address)
        {
            var m = Regex.Match(address.Replace("$", ""), @"^([A-Za-z]+)(\d+)(?::([A-Za-z]+)(\d+))?$");
            if (!m.Success) throw new System.Runtime.InteropServices.COMException("Exception from HRESULT: 0x800A03EC (" + address + ")");
            int r1 = int.Parse(m.Groups[2].Value), c1 = ColumnNumber(m.Groups[1].Value);
            int r2 = m.Groups[3].Success ? int.Parse(m.Groups[4].Value) : r1, c2 = m.Groups[3].Success ? ColumnNumber(m.Groups[3].Value) : c1;
            return new Range(sheet, Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2));
        }

        private static int ColumnNumber(string letters) => letters.ToUpperInvariant().Aggregate(0, (n, ch) => n * 26 + (ch - 'A' + 1));

        private static string ColumnLetters(int n)
        {
            var s = "";
            for (; n > 0; n = (n - 1) / 26) s = (char)('A' + (n - 1) % 26) + s;
            return s;
        }

        public Worksheet Worksheet => _sheet;
        public Application Application => _sheet.Parent.Application;
        public int Row { get; }
        public int Column { get; }
        public int Count => (LastRow - Row + 1) * (LastColumn - Column + 1);
        public Range Rows => this;
        public Range Columns => this;

        /// <summary>Cells[row, column], relative to this range, as in Excel.</summary>
        public Range this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                int r = Convert.ToInt32(RowIndex), c = ColumnIndex == null ? 1 : Convert.ToInt32(ColumnIndex);
                return new Range(_sheet, Row + r - 1, Column + c - 1, Row + r - 1, Column + c - 1);
            }
        }

        public Range Cells => this;

        /// <summary>The top-left cell's value (a single cell), as Excel gives Value for one cell.</summary>
        public object Value
        {
            get => _sheet.Values.TryGetValue((Row, Column), out var v) ? v : null;
            set
            {
                if (_sheet.Protected) throw new System.Runtime.InteropServices.COMException("The cell or chart you're trying to change is on a protected sheet.");
                for (int r = Row; r <= LastRow; r++)
                    for (int c = Column; c <= LastColumn; c++)
                    {
                        var text = value as string;
                        // A leading apostrophe stores the rest as text, as in Excel.
                        if (value == null || text == "") _sheet.Values.Remove((r, c));
                        else _sheet.Values[(r, c)] = text != null && text.StartsWith("'") ? text.Substring(1) : value;
                    }
                _sheet.Parent.Saved = false;
            }
        }

        public object FormulaR1C1 { get => Value; set => Value = value; }
        public object Formula { get => Value; set => Value = value; }
        public object Text => Convert.ToString(Value);

        public string Address(object RowAbsolute = null, object ColumnAbsolute = null, XlReferenceStyle ReferenceStyle = XlReferenceStyle.xlA1,
            object External = null, object RelativeTo = null)
        {
            bool rowAbs = !(RowAbsolute is bool ra) || ra, colAbs = !(ColumnAbsolute is bool ca) || ca;
            string Cell(int r, int c) => (colAbs ? "$" : "") + ColumnLetters(c) + (rowAbs ? "$" : "") + r;
            var address = Cell(Row, Column) + (Count > 1 ? ":" + Cell(LastRow, LastColumn) : "");
            return External is bool ext && ext ? "[" + _sheet.Parent.Name + "]" + _sheet.Name + "!" + address : address;
        }

        public object Name
        {
            get
            {
                var address = "=" + _sheet.Name + "!" + Address();
                return _sheet.Parent.Names.Items.FirstOrDefault(n => n.RefersTo.Replace("'", "") == address);
            }
            set => _sheet.Parent.Names.Add(value, "=" + _sheet.Name + "!" + Address());
        }

        public void ClearContents() => Value = null;

        public void Select()
        {
            _sheet.Activate();
            _sheet.Selected = this;
            _sheet.Parent.Selected(_sheet, this);
        }

        public IEnumerator GetEnumerator()
        {
            for (int r = Row; r <= LastRow; r++)
                for (int c = Column; c <= LastColumn; c++)
                    yield return new Range(_sheet, r, c, r, c);
        }
    }
}
