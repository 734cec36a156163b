// Stand-in for Word's fields (Microsoft.Office.Interop.Word): each field keeps its code (a story of its own) and its
// result (a span of the text it stands in); only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Word
{
    public partial class Fields : IEnumerable
    {
        private readonly Document _doc;
        private readonly Story _story;
        private readonly int _start, _end;

        internal Fields(Document doc, Story story, int start, int end) { _doc = doc; _story = story; _start = start; _end = end; }

        private List<Field> Items => _doc.FieldList.Where(f => f.Anchor.Story == _story && f.Anchor.Start >= _start && f.Anchor.End <= _end)
                                                    .OrderBy(f => f.Anchor.Start).ToList();

        public int Count => Items.Count;
        public Field this[int Index] => Items[Index - 1];

        /// <summary>Puts a field in place of the range's text; its code is the type's keyword and Text.</summary>
        public Field Add(Range Range, object Type = null, object Text = null, object PreserveFormatting = null)
        {
            var type = Type == null ? WdFieldType.wdFieldEmpty : (WdFieldType)Convert.ToInt32(Type);
            var code = (Field.Keyword(type) + " " + Convert.ToString(Text)).Trim();
            // The code range of a field just deleted stands where that field stood, as in Word: the new field goes there.
            if (Range.Story.Owner != null && !_doc.FieldList.Contains(Range.Story.Owner)) Range = Range.Story.Owner.Result;
            Range.Text = "";
            var field = new Field(_doc, Range.Story, Range.Start, " " + code + " ");
            _doc.FieldList.Add(field);
            field.Update();
            return field;
        }

        public int Update()
        {
            foreach (var f in Items) f.Update();
            return 0;
        }

        public void ToggleShowCodes() { foreach (var f in Items) f.ShowCodes = !f.ShowCodes; }

        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public partial class Field
    {
        private static readonly Dictionary<WdFieldType, string> Keywords = new Dictionary<WdFieldType, string>
        {
            { WdFieldType.wdFieldRef, "REF" }, { WdFieldType.wdFieldIf, "IF" }, { WdFieldType.wdFieldMergeField, "MERGEFIELD" },
            { WdFieldType.wdFieldAsk, "ASK" }, { WdFieldType.wdFieldFillIn, "FILLIN" }, { WdFieldType.wdFieldDocVariable, "DOCVARIABLE" },
            { WdFieldType.wdFieldDocProperty, "DOCPROPERTY" }, { WdFieldType.wdFieldHyperlink, "HYPERLINK" },
        };

        private readonly Document _doc;
        internal readonly Range Anchor;
        internal readonly Story CodeStory;

        internal Field(Document doc, Story story, int at, string code)
        {
            _doc = doc;
            Anchor = new Range(story, at, at);
            CodeStory = new Story(doc, story.Type, code) { Owner = this };
        }

        internal static string Keyword(WdFieldType type) => Keywords.TryGetValue(type, out var k) ? k : "";

        public Range Code => new Range(CodeStory, 0, CodeStory.Length);
        public Range Result => Anchor.Duplicate;
        public bool Locked { get; set; }
        public bool ShowCodes { get; set; }

        public WdFieldType Type
        {
            get
            {
                var word = Code.Text.Trim().Split(' ').FirstOrDefault() ?? "";
                var hit = Keywords.FirstOrDefault(k => string.Equals(k.Value, word, StringComparison.OrdinalIgnoreCase));
                return hit.Value == null ? WdFieldType.wdFieldEmpty : hit.Key;
            }
        }

        /// <summary>Word's own update of the fields that show document data (DOCVARIABLE, REF); other results stay as they are.</summary>
        public bool Update()
        {
            if (Locked) return true;
            var args = Code.Text.Trim().Split(new[] { ' ' }, 3, StringSplitOptions.RemoveEmptyEntries);
            if (args.Length < 2) return true;
            var name = args[1].Trim('"');
            string result = null;
            if (Type == WdFieldType.wdFieldDocVariable) _doc.VariableMap.TryGetValue(name, out result);
            else if (Type == WdFieldType.wdFieldRef && _doc.BookmarkMap.TryGetValue(name, out var bookmark)) result = bookmark.Text;
            if (result != null) Anchor.Text = result;
            return true;
        }

        public void Select() => Anchor.Select();

        public void Delete()
        {
            _doc.FieldList.Remove(this);
            Anchor.Delete();
        }

        /// <summary>Leaves the result as plain text.</summary>
        public void Unlink() => _doc.FieldList.Remove(this);
    }
}
