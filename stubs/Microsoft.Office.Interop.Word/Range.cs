// Stand-in for Word's Range (Microsoft.Office.Interop.Word): a span of one story's text held in memory, with only
// the members the parts call.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Word
{
    public partial class Range
    {
        internal readonly Story Story;
        internal readonly Span Span;

        internal Range(Story story, int start, int end)
        {
            Story = story;
            Span = story.Track(start, end);
        }

        public Document Document => Story.Document;
        public Application Application => Document?.Application;

        public int Start
        {
            get => Span.Start;
            set { Span.Start = Clamp(value); if (Span.End < Span.Start) Span.End = Span.Start; }
        }

        public int End
        {
            get => Span.End;
            set { Span.End = Clamp(value); if (Span.Start > Span.End) Span.Start = Span.End; }
        }

        private int Clamp(int p) => Math.Max(0, Math.Min(p, Story.Length));

        public string Text
        {
            get => Story.Get(Start, End);
            set
            {
                int start = Start, end = End;
                // A table cell's "\r\a" mark stays, as in Word.
                if (end - start >= 2 && Story.Get(end - 2, end) == "\r\a" && !(value ?? "").EndsWith("\r\a")) end -= 2;
                Story.Replace(start, end, value);
                Span.Start = start;
                Span.End = start + (value ?? "").Length;
                Document?.WriteBack(this);
            }
        }

        public Range Duplicate => new Range(Story, Start, End);

        public void SetRange(int Start, int End) { Span.Start = Clamp(Start); Span.End = Math.Max(Span.Start, Clamp(End)); }

        /// <summary>By value with the enum and by reference with object, as the parts call it (Visual Basic takes either).</summary>
        public void Collapse(WdCollapseDirection Direction = WdCollapseDirection.wdCollapseStart)
        {
            if (Direction == WdCollapseDirection.wdCollapseStart) Span.End = Span.Start; else Span.Start = Span.End;
        }

        public void InsertAfter(string Text)
        {
            int start = Start, end = End;
            Story.Replace(end, end, Text);
            Span.Start = start;
            Span.End = end + Text.Length;
        }

        public void InsertBefore(string Text)
        {
            int start = Start, end = End;
            Story.Replace(start, start, Text);
            Span.Start = start;
            Span.End = end + Text.Length;
        }

        public int Delete(object Unit = null, object Count = null)
        {
            int length = End - Start;
            Story.Replace(Start, End, "");
            return length;
        }

        public void Select()
        {
            if (Document != null) Document.App.Selection.SetRange(Story, Start, End);
        }

        public bool InRange(Range Range) => Range.Story == Story && Start >= Range.Start && End <= Range.End;

        public ContentControls ContentControls => new ContentControls(Document, Document.Controls.Where(c => c.Anchor.Story == Story && c.Anchor.Start >= Start && c.Anchor.End <= End));

        public ContentControl ParentContentControl => Document.Controls
            .Where(c => c.Anchor.Story == Story && c.Anchor.Start <= Start && c.Anchor.End >= End)
            .OrderBy(c => c.Anchor.End - c.Anchor.Start).FirstOrDefault();

        public WdStoryType StoryType => Story.Type;
        public Range NextStoryRange => null;

        public Fields Fields => new Fields(Document, Story, Start, End);
        public Bookmarks Bookmarks => new Bookmarks(Document, this);
        public Tables Tables => new Tables(Document, Document.TableList.Where(t => t.Overlaps(this)));
        public Paragraphs Paragraphs => new Paragraphs(this);
        /// <summary>The highlight over the whole range (kept by the document, so other ranges over the text see it).</summary>
        public WdColorIndex HighlightColorIndex
        {
            get => Mark(Document.Highlights, default(WdColorIndex));
            set => SetMark(Document.Highlights, value);
        }

        /// <summary>The value of the document's last mark that covers the whole range, or none.</summary>
        private T Mark<T>(List<(Range Range, T Value)> marks, T none)
        {
            var hit = marks.LastOrDefault(m => m.Range.Story == Story && m.Range.Start <= Start && m.Range.End >= End);
            return hit.Range == null ? none : hit.Value;
        }

        /// <summary>Marks the range with the value, in place of the marks within it.</summary>
        private void SetMark<T>(List<(Range Range, T Value)> marks, T value)
        {
            marks.RemoveAll(m => m.Range.InRange(this));
            marks.Add((Duplicate, value));
        }
        public Font Font { get; set; } = new Font();
        public ParagraphFormat ParagraphFormat { get; set; } = new ParagraphFormat();
        public Find Find => _find ?? (_find = new Find(this));
        private Find _find;

        /// <summary>The flat OPC text Word would give; the stand-in gives the range's text in a w:t run.</summary>
        public string WordOpenXML => new System.Xml.Linq.XElement("text", Text).ToString();

        /// <summary>Word's Range.Information[type], as the parts index it.</summary>
        public dynamic this[WdInformation Type] => GetInformation(Type);
        public RangeInformation Information => new RangeInformation(this);

        internal object GetInformation(WdInformation type)
        {
            var table = Document.TableList.FirstOrDefault(t => t.Overlaps(this));
            switch (type)
            {
                case WdInformation.wdWithInTable: return table != null;
                case WdInformation.wdEndOfRangeRowNumber: return table == null ? -1 : table.RowAt(End);
                case WdInformation.wdInFieldCode: return Document.FieldList.Any(f => f.CodeStory == Story);
                default: return 1;
            }
        }

        public void InsertParagraphBefore() => InsertBefore("\r");
        public void InsertParagraphAfter() => InsertAfter("\r");
        public void InsertParagraph() => Text = "\r";

        public object Parent => Document;
        public Range FormattedText { get => Duplicate; set => Text = value.Text; }
        public Comments Comments => new Comments(Document.CommentList.Where(c => c.Scope.Story == Story && c.Scope.Start < End && c.Scope.End > Start));
        public InlineShapes InlineShapes => new InlineShapes();
        public Hyperlinks Hyperlinks => new Hyperlinks(Fields.Cast<Field>());
        public ShapeRange ShapeRange => new ShapeRange(Document.Shapes.Items.Where(sh => sh.Anchor != null && sh.Anchor.InRange(this)));

        /// <summary>Inserts the text that the XML carries.</summary>
        public void InsertXML(string XML, object Transform = null) => Text = System.Xml.Linq.XElement.Parse(XML).Value;

        /// <summary>Writes the range's text to the file (the stand-in's plain form of a fragment).</summary>
        public void ExportFragment(string FileName, WdSaveFormat Format) => System.IO.File.WriteAllText(FileName, Text);

        internal Range CollapsedAtStart() { Collapse(WdCollapseDirection.wdCollapseStart); return this; }

        public void Copy() => ApplicationClass.Clipboard = Text;

        public void Paste()
        {
            if (ApplicationClass.Clipboard != null) Text = ApplicationClass.Clipboard;
        }

        public void PasteAndFormat(WdRecoveryType Type)
        {
            if (ApplicationClass.Clipboard != null) Text = ApplicationClass.Clipboard;
        }

        public void Collapse(ref object Direction) => Collapse(Direction == null ? WdCollapseDirection.wdCollapseStart : (WdCollapseDirection)Convert.ToInt32(Direction));

        /// <summary>Collapses to the start (or end, when moving forward) and moves Count units; gives the units moved.</summary>
        public int Move(ref object Unit, ref object Count)
        {
            int count = Count == null ? 1 : Convert.ToInt32(Count);
            Collapse(count > 0 ? WdCollapseDirection.wdCollapseEnd : WdCollapseDirection.wdCollapseStart);
            int moved = Step(Start, count, UnitOf(Unit), out int to);
            SetRange(to, to);
            return moved;
        }

        public int MoveStart(object Unit = null, object Count = null)
        {
            int moved = Step(Start, Count == null ? 1 : Convert.ToInt32(Count), UnitOf(Unit), out int to);
            Start = to;
            return moved;
        }

        public int MoveStartUntil(ref object Cset, ref object Count)
        {
            int p = Until(Start, Convert.ToString(Cset), Convert.ToInt32(Count));
            if (p < 0) return 0;
            int moved = p - Start;
            Start = p;
            return moved;
        }

        public int MoveEndUntil(ref object Cset, ref object Count)
        {
            int p = Until(End, Convert.ToString(Cset), Convert.ToInt32(Count));
            if (p < 0) return 0;
            int moved = p - End;
            End = p;
            return moved;
        }

        public int Expand(object Unit = null)
        {
            int start = Start, end = End;
            if (UnitOf(Unit) == WdUnits.wdParagraph)
            {
                var text = Story.Text.ToString();
                start = start == 0 ? 0 : text.LastIndexOf('\r', Math.Max(0, start - 1)) + 1;
                int e = end > start && text[end - 1] == '\r' ? end - 1 : text.IndexOf('\r', end);
                end = e < 0 ? text.Length : e + 1;
            }
            else if (UnitOf(Unit) == WdUnits.wdStory) { start = 0; end = Story.Length; }
            int grown = (Start - start) + (end - End);
            SetRange(start, end);
            return grown;
        }

        private static WdUnits UnitOf(object unit) => unit == null ? WdUnits.wdCharacter : (WdUnits)Convert.ToInt32(unit);

        /// <summary>Moves a position count characters, words or paragraphs; gives how many units it could move.</summary>
        private int Step(int from, int count, WdUnits unit, out int to)
        {
            var text = Story.Text.ToString();
            int moved = 0, p = from, dir = Math.Sign(count);
            while (moved < Math.Abs(count))
            {
                if (dir > 0 ? p >= text.Length : p <= 0) break;
                if (unit == WdUnits.wdCharacter) p += dir;
                else
                {
                    Func<char, bool> stop = unit == WdUnits.wdParagraph ? (Func<char, bool>)(c => c == '\r') : c => char.IsWhiteSpace(c);
                    if (dir > 0) { while (p < text.Length && !stop(text[p])) p++; while (p < text.Length && stop(text[p])) p++; }
                    else { p--; while (p > 0 && stop(text[p])) p--; while (p > 0 && !stop(text[p - 1])) p--; }
                }
                moved++;
            }
            to = p;
            return moved * dir;
        }

        /// <summary>The next position (forward) or the one after the last match (backward) of any of the characters; -1 if none.</summary>
        private int Until(int from, string cset, int count)
        {
            var text = Story.Text.ToString();
            if (count > 0)
            {
                int i = text.IndexOfAny(cset.ToCharArray(), from);
                return i;
            }
            int j = from <= 0 ? -1 : text.LastIndexOfAny(cset.ToCharArray(), from - 1);
            return j < 0 ? -1 : j + 1;
        }

        public override string ToString() => Text;
    }
}
