// Stand-in for the smaller Word objects (Microsoft.Office.Interop.Word): document variables, sections with their
// headers and footers, story ranges, windows, templates, styles, fonts, paragraph formats, find; only the members the
// parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Word
{
    public partial class Variables : IEnumerable
    {
        private readonly Document _doc;
        internal Variables(Document doc) { _doc = doc; }

        public int Count => _doc.VariableMap.Count;

        public Variable this[object Index] => Index is string name ? new Variable(_doc, name) : new Variable(_doc, _doc.VariableMap.Keys.ElementAt(Convert.ToInt32(Index) - 1));

        public Variable Add(string Name, object Value = null)
        {
            if (_doc.VariableMap.ContainsKey(Name)) throw new System.Runtime.InteropServices.COMException("This variable already exists.");
            _doc.VariableMap[Name] = Convert.ToString(Value);
            _doc.Saved = false;
            return new Variable(_doc, Name);
        }

        public IEnumerator GetEnumerator() => _doc.VariableMap.Keys.ToList().Select(k => new Variable(_doc, k)).GetEnumerator();
    }

    /// <summary>A document variable; reading the value of one that does not exist fails as in Word.</summary>
    public partial class Variable
    {
        private readonly Document _doc;
        internal Variable(Document doc, string name) { _doc = doc; Name = name; }

        public string Name { get; }

        public string Value
        {
            get => _doc.VariableMap.TryGetValue(Name, out var v) ? v : throw new System.Runtime.InteropServices.COMException("Object has been deleted.");
            set { _doc.VariableMap[Name] = value; _doc.Saved = false; }
        }

        public void Delete() => _doc.VariableMap.Remove(Name);
    }

    public partial class Sections : IEnumerable
    {
        private readonly Section _only;
        internal Sections(Document doc) { _only = new Section(doc); }

        public int Count => 1;
        public Section this[int Index] => Index == 1 ? _only : throw new System.Runtime.InteropServices.COMException("The requested member of the collection does not exist.");
        public Section First => _only;
        public IEnumerator GetEnumerator() => new[] { _only }.GetEnumerator();
    }

    /// <summary>The document's one section; its headers and footers are stories of the document.</summary>
    public partial class Section
    {
        private readonly Document _doc;
        internal Section(Document doc) { _doc = doc; }

        public Range Range => _doc.Content;
        public HeadersFooters Headers => new HeadersFooters(_doc, true);
        public HeadersFooters Footers => new HeadersFooters(_doc, false);
    }

    public partial class HeadersFooters : IEnumerable
    {
        private readonly Document _doc;
        private readonly bool _headers;
        internal HeadersFooters(Document doc, bool headers) { _doc = doc; _headers = headers; }

        public int Count => 3;
        public HeaderFooter this[WdHeaderFooterIndex Index] => new HeaderFooter(_doc, Story(Index));

        private WdStoryType Story(WdHeaderFooterIndex index)
        {
            switch (index)
            {
                case WdHeaderFooterIndex.wdHeaderFooterFirstPage: return _headers ? WdStoryType.wdFirstPageHeaderStory : WdStoryType.wdFirstPageFooterStory;
                case WdHeaderFooterIndex.wdHeaderFooterEvenPages: return _headers ? WdStoryType.wdEvenPagesHeaderStory : WdStoryType.wdEvenPagesFooterStory;
                default: return _headers ? WdStoryType.wdPrimaryHeaderStory : WdStoryType.wdPrimaryFooterStory;
            }
        }

        public IEnumerator GetEnumerator() =>
            new[] { WdHeaderFooterIndex.wdHeaderFooterPrimary, WdHeaderFooterIndex.wdHeaderFooterFirstPage, WdHeaderFooterIndex.wdHeaderFooterEvenPages }
                .Select(i => this[i]).GetEnumerator();
    }

    public partial class HeaderFooter
    {
        private readonly Document _doc;
        private readonly WdStoryType _type;
        internal HeaderFooter(Document doc, WdStoryType type) { _doc = doc; _type = type; }

        public bool Exists => _doc.Stories.ContainsKey(_type);
        public bool LinkToPrevious { get; set; }

        /// <summary>As in Word, the shapes of all headers and footers.</summary>
        public Shapes Shapes
        {
            get
            {
                var shapes = new Shapes();
                shapes.Items.AddRange(_doc.Shapes.Items.Where(sh => sh.Anchor != null && sh.Anchor.Story.Type != WdStoryType.wdMainTextStory));
                return shapes;
            }
        }
        public Range Range { get { var s = _doc.StoryOf(_type); return new Range(s, 0, s.Length); } }
    }

    /// <summary>The main text and each header or footer story the document has.</summary>
    public partial class StoryRanges : IEnumerable
    {
        private readonly Document _doc;
        internal StoryRanges(Document doc) { _doc = doc; }

        public int Count => 1 + _doc.Stories.Count;
        public Range this[WdStoryType Index] { get { var s = _doc.StoryOf(Index); return new Range(s, 0, s.Length); } }

        public IEnumerator GetEnumerator() =>
            new[] { _doc.Main }.Concat(_doc.Stories.Values).Select(s => new Range(s, 0, s.Length)).ToList().GetEnumerator();
    }

    public partial class Window
    {
        private readonly ApplicationClass _app;
        internal Window(ApplicationClass app) { _app = app; }

        public Document Document => _app.ActiveDocument;
        public Selection Selection => _app.Selection;
        public View View { get; } = new View();
        public int Left { get; set; }
        public int Top { get; set; }
        public int Width { get; set; } = 1024;
        public int Height { get; set; } = 768;
        public Pane ActivePane => new Pane(View);
        public void Activate() => _app.ActiveDocument.Activate();
        public void SetFocus() { }
        public void ScrollIntoView(object obj, object Start = null) { }
    }

    public partial class Pane
    {
        internal Pane(View view) { View = view; }
        public View View { get; }
    }

    public partial class View
    {
        public WdSeekView SeekView { get; set; }
        public WdViewType Type { get; set; } = WdViewType.wdPrintView;
        public WdSpecialPane SplitSpecial { get; set; }
        public bool ShowFieldCodes { get; set; }
        public bool ShowHiddenText { get; set; }
        public bool ShowBookmarks { get; set; }
        public bool ReadingLayout { get; set; }
        public bool ReadingLayoutActualView { get; set; }
    }

    public partial class Templates : IEnumerable
    {
        private readonly List<Template> _items;
        internal Templates(IEnumerable<Template> items) { _items = items.ToList(); }

        public int Count => _items.Count;
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Template
    {
        internal Template(string fullName) { FullName = fullName; }

        public string FullName { get; }
        public bool Saved { get; set; } = true;
        public AutoTextEntries AutoTextEntries { get; } = new AutoTextEntries();
        public void Save() => Saved = true;
        public string Name => System.IO.Path.GetFileName(FullName);
        public string Path => System.IO.Path.GetDirectoryName(FullName) ?? "";
    }

    public partial class AutoTextEntries : IEnumerable
    {
        private readonly List<object> _items = new List<object>();
        public int Count => _items.Count;
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Options
    {
        public bool AllowReadingMode { get; set; } = true;
        public bool UpdateFieldsAtPrint { get; set; }
        public bool MapPaperSize { get; set; }
        public bool CheckGrammarWithSpelling { get; set; }
    }

    public partial class Windows : IEnumerable
    {
        private readonly List<Window> _items;
        internal Windows(params Window[] items) { _items = items.ToList(); }
        public int Count => _items.Count;
        public Window this[int Index] => _items[Index - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Styles : IEnumerable
    {
        internal readonly List<Style> Items = new List<Style>();

        public int Count => Items.Count;
        public Style this[object Index] => Index is string name ? Items.First(s => s.NameLocal == name) : Items[Convert.ToInt32(Index) - 1];

        public Style Add(string Name, ref object Type)
        {
            var style = new Style(Name, (WdStyleType)Convert.ToInt32(Type));
            Items.Add(style);
            return style;
        }

        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public partial class Style
    {
        internal Style(string name, WdStyleType type) { NameLocal = name; Type = type; }

        public string NameLocal { get; set; }
        public WdStyleType Type { get; }
        public int Priority { get; set; }
        public bool UnhideWhenUsed { get; set; }
        public bool Visibility { get; set; }
        internal object BaseStyle;
        public void set_BaseStyle(ref object prop) => BaseStyle = prop;
        public Font Font { get; set; } = new Font();
        public ParagraphFormat ParagraphFormat { get; set; } = new ParagraphFormat();
        public override string ToString() => NameLocal;
    }

    public partial class Font
    {
        public string Name { get; set; } = "Calibri";
        public float Size { get; set; } = 11;
        public int Bold { get; set; }
        public int Italic { get; set; }
        public int Superscript { get; set; }
        public int Hidden { get; set; }
        public WdColorIndex ColorIndex { get; set; }
        public WdColor Color { get; set; } = WdColor.wdColorAutomatic;
    }

    public partial class ParagraphFormat
    {
        public float SpaceBefore { get; set; }
        public float SpaceAfter { get; set; }
        public int Alignment { get; set; }
        public ParagraphFormat Duplicate => (ParagraphFormat)MemberwiseClone();
    }

    public partial class RangeInformation
    {
        private readonly Range _range;
        internal RangeInformation(Range range) { _range = range; }
        public dynamic this[WdInformation Type] => _range.GetInformation(Type);
    }

    /// <summary>Find over a range's text: "^p" stands for the paragraph mark; Replace 1 replaces one, 2 all.</summary>
    public partial class Find
    {
        private readonly Range _range;
        internal Find(Range range) { _range = range; }

        public string Text { get; set; } = "";
        public bool Found { get; private set; }

        public bool Execute(object FindText = null, object MatchCase = null, object MatchWholeWord = null, object MatchWildcards = null,
            object MatchSoundsLike = null, object MatchAllWordForms = null, object Forward = null, object Wrap = null, object Format = null,
            object ReplaceWith = null, object Replace = null, object MatchKashida = null, object MatchDiacritics = null,
            object MatchAlefHamza = null, object MatchControl = null)
        {
            var what = Unescape(FindText as string ?? Text);
            int mode = Replace == null ? 0 : Convert.ToInt32(Replace);
            var comparison = MatchCase is bool mc && mc ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            Found = false;
            int from = _range.Start, to = _range.End;
            while (what.Length > 0)
            {
                int i = _range.Story.Get(from, to).IndexOf(what, comparison);
                if (i < 0) break;
                Found = true;
                var hit = new Range(_range.Story, from + i, from + i + what.Length);
                if (mode == 0) { _range.SetRange(hit.Start, hit.End); break; }
                var with = Unescape(Convert.ToString(ReplaceWith));
                hit.Text = with;
                to += with.Length - what.Length;
                from = hit.End;
                if (mode == 1) break;
            }
            return Found;
        }

        private static string Unescape(string s) => (s ?? "").Replace("^p", "\r").Replace("^t", "\t");
    }
}
