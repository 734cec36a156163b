// Stand-in for the Word objects the Visual Basic add-ins call typed (Microsoft.Office.Interop.Word): mail merge (the
// data source's first record shown in the merge fields), comments, shapes, protected view, borders; plain state the
// add-ins set and read back, only the members they call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Microsoft.Office.Interop.Word
{
    public partial class MailMerge
    {
        public WdMailMergeMainDocType MainDocumentType { get; set; } = WdMailMergeMainDocType.wdNotAMergeDocument;
        private bool _viewFieldCodes;

        /// <summary>False with a data source attached shows its first record in the merge fields, as Word does.</summary>
        public bool ViewMailMergeFieldCodes
        {
            get => _viewFieldCodes;
            set
            {
                _viewFieldCodes = value;
                if (value || DataSource.Name == "") return;
                var rows = File.ReadAllLines(DataSource.Name).Select(l => l.Split('\t').Select(c => c.Trim('"')).ToList()).ToList();
                if (rows.Count < 2) return;
                foreach (var merge in Document.FieldList.Where(f => f.Type == WdFieldType.wdFieldMergeField).ToList())
                {
                    var column = rows[0].FindIndex(n => string.Equals(n, merge.Code.Text.Trim().Split(' ').Skip(1).FirstOrDefault(), StringComparison.OrdinalIgnoreCase));
                    if (column >= 0 && column < rows[1].Count) merge.Anchor.Text = rows[1][column];
                }
            }
        }
        public bool SuppressBlankLines { get; set; }
        public int Destination { get; set; }
        public MailMergeDataSource DataSource { get; } = new MailMergeDataSource();
        internal Document Document;
        public MailMergeFields Fields => new MailMergeFields(Document);

        public void OpenDataSource(string Name, object Format = null, object ConfirmConversions = null, object ReadOnly = null, object LinkToSource = null,
            object AddToRecentFiles = null, object PasswordDocument = null, object PasswordTemplate = null, object Revert = null,
            object WritePasswordDocument = null, object WritePasswordTemplate = null, object Connection = null, object SQLStatement = null,
            object SQLStatement1 = null, object OpenExclusive = null, object SubType = null)
        {
            if (!File.Exists(Name)) throw new System.Runtime.InteropServices.COMException("Word could not find the data source " + Name);
            DataSource.Name = Name;
        }

        /// <summary>The stand-in has no printer: a merge sent to one is a no-op.</summary>
        public void Execute(object Pause = null) { }
    }

    public partial class MailMergeDataSource
    {
        public string Name { get; internal set; } = "";
    }

    public partial class MailMergeFields
    {
        private readonly Document _doc;
        internal MailMergeFields(Document doc) { _doc = doc; }
        public int Count => _doc.FieldList.Count(f => f.Type == WdFieldType.wdFieldMergeField);
        public Field Add(Range Range, string Name) => _doc.Fields.Add(Range, WdFieldType.wdFieldMergeField, Name);
    }

    /// <summary>The hyperlinks in a range: its HYPERLINK fields.</summary>
    public partial class Hyperlinks : IEnumerable
    {
        private readonly List<Hyperlink> _items;
        internal Hyperlinks(IEnumerable<Field> fields) { _items = fields.Where(f => f.Type == WdFieldType.wdFieldHyperlink).Select(f => new Hyperlink(f)).ToList(); }
        public int Count => _items.Count;
        public Hyperlink this[object Index] => _items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Hyperlink
    {
        private readonly Field _field;
        internal Hyperlink(Field field) { _field = field; }

        /// <summary>The link target: the quoted first argument of the field code.</summary>
        public string Address => _field.Code.Text.Trim().Split(new[] { ' ' }, 2).Skip(1).FirstOrDefault()?.Trim().Split('"').Where(p => p.Trim().Length > 0).FirstOrDefault() ?? "";
        public Range Range => _field.Result;
    }

    public partial class ShapeRange : IEnumerable
    {
        private readonly List<Shape> _items;
        internal ShapeRange(IEnumerable<Shape> shapes) { _items = shapes.ToList(); }
        public int Count => _items.Count;
        public Shape this[object Index] => _items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Comments : IEnumerable
    {
        private readonly List<Comment> _items;
        internal Comments(IEnumerable<Comment> items) { _items = items.ToList(); }
        public int Count => _items.Count;
        public Comment this[int Index] => _items[Index - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Comment
    {
        internal Comment(Range scope, string text) { Scope = scope; Text = text; }
        public Range Scope { get; }
        public string Text { get; }
    }

    public partial class InlineShapes : IEnumerable
    {
        public int Count => 0;
        public IEnumerator GetEnumerator() => Enumerable.Empty<object>().GetEnumerator();
    }

    public partial class Shapes : IEnumerable
    {
        internal readonly List<Shape> Items = new List<Shape>();
        public int Count => Items.Count;
        public Shape this[object Index] => Index is string name ? Items.First(s => s.Name == name) : Items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    /// <summary>A drawing shape anchored in the text; a text box holds its own story.</summary>
    public partial class Shape
    {
        public string Name { get; set; }
        public Microsoft.Office.Core.MsoAutoShapeType AutoShapeType { get; set; }
        public Range Anchor { get; internal set; }
        public LineFormat Line { get; } = new LineFormat();
        public TextFrame TextFrame { get; internal set; }

        /// <summary>The shapes of a group; a single shape has none.</summary>
        public Shapes GroupItems { get; } = new Shapes();
    }

    public partial class LineFormat
    {
        public Microsoft.Office.Core.MsoTriState Visible { get; set; } = Microsoft.Office.Core.MsoTriState.msoTrue;
    }

    public partial class TextFrame
    {
        internal TextFrame(Range range) { TextRange = range; }
        public bool HasText => TextRange.Text.Length > 0;
        public Range TextRange { get; }
    }

    public partial class Characters : IEnumerable
    {
        private readonly Range _range;
        internal Characters(Range range) { _range = range; }
        public int Count => _range.End - _range.Start;
        public Range this[int Index] => new Range(_range.Story, _range.Start + Index - 1, _range.Start + Index);
        public IEnumerator GetEnumerator() => Enumerable.Range(1, Count).Select(i => this[i]).GetEnumerator();
    }

    /// <summary>Word's document interface as the add-ins name it (the editor of an Outlook item).</summary>
    public interface _Document
    {
        Characters Characters { get; }
        Range Content { get; }
        Range Range(object Start = null, object End = null);
    }

    public partial class ProtectedViewWindow
    {
        public Document Document { get; internal set; }
    }

    public partial class Border
    {
        public WdLineStyle LineStyle { get; set; }
        public WdLineWidth LineWidth { get; set; }
    }

    public partial class Borders
    {
        public Border this[WdBorderType Index] => _each.TryGetValue(Index, out var b) ? b : _each[Index] = new Border();
        private readonly Dictionary<WdBorderType, Border> _each = new Dictionary<WdBorderType, Border>();
    }
}
