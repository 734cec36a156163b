// Stand-in for Word's Selection (Microsoft.Office.Interop.Word): where the cursor is in the active document;
// only the members the parts call.
namespace Microsoft.Office.Interop.Word
{
    public partial class Selection
    {
        private Range _range;

        internal Selection(ApplicationClass app) { }

        internal Story Story => _range?.Story;

        internal void SetRange(Story story, int start, int end) => _range = new Range(story, start, end);

        public Range Range => _range.Duplicate;
        public int Start { get => _range.Start; set => _range.Start = value; }
        public int End { get => _range.End; set => _range.End = value; }
        public string Text { get => _range.Text; set => _range.Text = value; }
        public Document Document => _range.Document;

        public Tables Tables => _range.Tables;
        public void Paste() => _range.Paste();
        public ShapeRange ShapeRange => _range.ShapeRange;
        public Fields Fields => _range.Fields;
        public void TypeText(string Text) { _range.Text = Text; _range.Collapse(WdCollapseDirection.wdCollapseEnd); }
        public void InsertParagraphAfter() => _range.InsertParagraphAfter();
        public void InsertXML(string XML, object Transform = null) => _range.InsertXML(XML);

        /// <summary>Moves the cursor to the end of the story.</summary>
        public int EndKey(object Unit = null, object Extend = null)
        {
            int moved = _range.Story.Length - _range.End;
            _range.SetRange(_range.Story.Length, _range.Story.Length);
            return moved;
        }

        /// <summary>Moves the cursor to the start of the next paragraph (Word: one line down).</summary>
        public int MoveDown(object Unit = null, object Count = null, object Extend = null)
        {
            var next = _range.Paragraphs.Last?.Next();
            if (next == null) return 0;
            SetRange(_range.Story, next.Range.Start, next.Range.Start);
            return 1;
        }
    }
}
