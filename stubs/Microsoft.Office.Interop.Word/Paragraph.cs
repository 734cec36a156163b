// Stand-in for Word's paragraphs (Microsoft.Office.Interop.Word): the pieces of a story's text up to and including
// each "\r"; only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Word
{
    public partial class Paragraphs : IEnumerable
    {
        private readonly List<Paragraph> _items = new List<Paragraph>();

        /// <summary>The paragraphs that the range touches.</summary>
        internal Paragraphs(Range range)
        {
            var story = range.Story;
            var text = story.Text.ToString();
            int start = 0, rs = range.Start, re = range.End;
            do
            {
                int mark = text.IndexOf('\r', start);
                int end = mark < 0 ? text.Length : mark + 1;
                if ((start < re && end > rs) || (rs == re && rs >= start && (rs < end || end == text.Length)))
                    _items.Add(new Paragraph(new Range(story, start, end)));
                start = end;
            } while (start < text.Length);
        }

        public int Count => _items.Count;
        public Paragraph this[int Index] => _items[Index - 1];
        public Paragraph First => _items.FirstOrDefault();
        public Paragraph Last => _items.LastOrDefault();
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Paragraph
    {
        private readonly Range _range;
        internal Paragraph(Range range) { _range = range; }

        public Range Range => _range.Duplicate;
        public ParagraphFormat Format { get; set; } = new ParagraphFormat();

        public Paragraph Next(object Count = null)
        {
            var after = new Range(_range.Story, _range.End, _range.Story.Length);
            return _range.End >= _range.Story.Length ? null : after.Paragraphs.First;
        }

        public Paragraph Previous(object Count = null)
        {
            if (_range.Start == 0) return null;
            return new Range(_range.Story, 0, _range.Start - 1).Paragraphs.Last;
        }
    }
}
