// Stand-in for Word's tables (Microsoft.Office.Interop.Word): rows of cells over spans of the document's text, each
// cell ending in Word's "\r\a" cell mark; only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Word
{
    public partial class Tables : IEnumerable
    {
        private readonly Document _doc;
        private readonly List<Table> _items;

        internal Tables(Document doc, IEnumerable<Table> items) { _doc = doc; _items = items.OrderBy(t => t.Range.Start).ToList(); }

        public int Count => _items.Count;
        public Table this[int Index] => _items[Index - 1];

        public Table Add(Range Range, int NumRows, int NumColumns, object DefaultTableBehavior = null, object AutoFitBehavior = null)
        {
            var table = new Table(_doc, Range.Story);
            int p = Range.Start;
            Range.Text = "";
            for (int r = 0; r < NumRows; r++) p = table.InsertRow(r, p, NumColumns);
            _doc.TableList.Add(table);
            return table;
        }

        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Table
    {
        private readonly Document _doc;
        internal readonly Story Story;
        internal readonly List<List<Range>> Grid = new List<List<Range>>();

        internal Table(Document doc, Story story) { _doc = doc; Story = story; }

        internal int InsertRow(int index, int at, int columns)
        {
            var row = new List<Range>();
            for (int c = 0; c < columns; c++)
            {
                Story.Replace(at, at, "\r\a");
                row.Add(new Range(Story, at, at + 2));
                at += 2;
            }
            Grid.Insert(index, row);
            return at;
        }

        internal bool Overlaps(Range r) => r.Story == Story && Grid.Count > 0 && r.Start < Range.End && r.End > Range.Start
                                           || r.Story == Story && Grid.Count > 0 && r.Start == r.End && r.Start >= Range.Start && r.Start < Range.End;

        internal int RowAt(int position)
        {
            for (int i = 0; i < Grid.Count; i++)
                if (position <= Grid[i].Last().End) return i + 1;
            return Grid.Count;
        }

        public Range Range => new Range(Story, Grid.First().First().Start, Grid.Last().Last().End);
        public Rows Rows => new Rows(this);
        public Columns Columns => new Columns(this);
        internal readonly Dictionary<int, float> Widths = new Dictionary<int, float>();
        public Cell Cell(int Row, int Column) => new Cell(this, Row, Column);
        public Borders Borders { get; } = new Borders();
        public bool ApplyStyleHeadingRows { get; set; }
        public bool ApplyStyleLastRow { get; set; }
        public bool ApplyStyleFirstColumn { get; set; }
        public bool ApplyStyleLastColumn { get; set; }
        public bool ApplyStyleRowBands { get; set; }
        public bool ApplyStyleColumnBands { get; set; }
        public void AutoFitBehavior(WdAutoFitBehavior Behavior) { }

        public void Delete()
        {
            var range = Range;
            _doc.TableList.Remove(this);
            range.Delete();
        }
    }

    public partial class Borders
    {
        public int Enable { get; set; }
    }

    public partial class Columns : IEnumerable
    {
        private readonly Table _table;
        internal Columns(Table table) { _table = table; }
        public int Count => _table.Grid.Count == 0 ? 0 : _table.Grid.Max(r => r.Count);
        public Column this[int Index] => Index >= 1 && Index <= Count ? new Column(_table, Index) : throw new System.Runtime.InteropServices.COMException("The requested member of the collection does not exist.");
        public IEnumerator GetEnumerator() => Enumerable.Range(1, Count).Select(i => new Column(_table, i)).GetEnumerator();
    }

    public partial class Column
    {
        private readonly Table _table;
        internal Column(Table table, int index) { _table = table; Index = index; }

        public int Index { get; }
        public float Width { get => _table.Widths.TryGetValue(Index, out var w) ? w : 0; set => _table.Widths[Index] = value; }
        public Cells Cells => new Cells(Enumerable.Range(1, _table.Grid.Count).Where(r => _table.Grid[r - 1].Count >= Index).Select(r => new Cell(_table, r, Index)));
        public void SetWidth(float ColumnWidth, WdRulerStyle RulerStyle) => Width = ColumnWidth;
    }

    public partial class Rows : IEnumerable
    {
        private readonly Table _table;
        internal Rows(Table table) { _table = table; }

        public int Count => _table.Grid.Count;
        public int HeadingFormat { get; set; }
        public Row this[int Index] => new Row(_table, Index);

        public Row Add(object BeforeRow = null)
        {
            var columns = _table.Grid.Max(r => r.Count);
            if (BeforeRow is Row before)
            {
                _table.InsertRow(before.Index - 1, before.Range.Start, columns);
                return new Row(_table, before.Index);
            }
            _table.InsertRow(_table.Grid.Count, _table.Range.End, columns);
            return new Row(_table, _table.Grid.Count);
        }

        public IEnumerator GetEnumerator() => Enumerable.Range(1, Count).Select(i => new Row(_table, i)).GetEnumerator();
    }

    public partial class Row
    {
        private readonly Table _table;
        internal Row(Table table, int index) { _table = table; Index = index; }

        public int Index { get; }
        public bool IsLast => Index == _table.Grid.Count;
        public Range Range => new Range(_table.Story, _table.Grid[Index - 1].First().Start, _table.Grid[Index - 1].Last().End);
        public Cells Cells => new Cells(Enumerable.Range(1, _table.Grid[Index - 1].Count).Select(c => new Cell(_table, Index, c)));
        public Borders Borders { get; } = new Borders();

        public void Delete()
        {
            var range = Range;
            _table.Grid.RemoveAt(Index - 1);
            range.Delete();
        }
    }

    public partial class Cells : IEnumerable
    {
        private readonly List<Cell> _items;
        internal Cells(IEnumerable<Cell> cells) { _items = cells.ToList(); }

        public int Count => _items.Count;
        public Cell this[int Index] => _items[Index - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Cell
    {
        private readonly Table _table;
        internal Cell(Table table, int row, int column)
        {
            _table = table;
            RowIndex = row;
            ColumnIndex = column;
            if (row < 1 || row > table.Grid.Count || column < 1 || column > table.Grid[row - 1].Count)
                throw new System.Runtime.InteropServices.COMException("The requested member of the collection does not exist.");
        }

        public int RowIndex { get; }
        public int ColumnIndex { get; }
        public bool WordWrap { get; set; } = true;

        /// <summary>Word computes table formulas; the stand-in leaves the formula as a field whose result stays empty.</summary>
        public void Formula(object Formula = null, object NumFormat = null) =>
            _table.Story.Document.Fields.Add(Range.Duplicate.CollapsedAtStart(), WdFieldType.wdFieldEmpty, "= " + Formula);

        /// <summary>The cell's text with its "\r\a" mark, as in Word.</summary>
        public Range Range => _table.Grid[RowIndex - 1][ColumnIndex - 1].Duplicate;

        public void Delete(object ShiftCells = null)
        {
            var cells = _table.Grid[RowIndex - 1];
            var range = cells[ColumnIndex - 1];
            cells.RemoveAt(ColumnIndex - 1);
            if (cells.Count == 0) _table.Grid.RemoveAt(RowIndex - 1);
            _table.Story.Replace(range.Start, range.End, "");
        }
    }
}
