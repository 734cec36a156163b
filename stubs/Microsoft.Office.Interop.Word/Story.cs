// Stand-in for Word's text stories (main text, headers, field codes): the characters of one story held in memory,
// and the spans (ranges, content controls, bookmarks, fields) that move when text before them changes.
using System;
using System.Collections.Generic;
using System.Text;

namespace Microsoft.Office.Interop.Word
{
    internal sealed class Span
    {
        public int Start, End;
        public Span(int start, int end) { Start = start; End = end; }
    }

    internal sealed class Story
    {
        public readonly Document Document;
        public readonly StringBuilder Text = new StringBuilder();
        private readonly List<WeakReference<Span>> _spans = new List<WeakReference<Span>>();

        public readonly WdStoryType Type;
        /// <summary>The field whose code this story holds (field-code stories only).</summary>
        public Field Owner;

        public Story(Document document, WdStoryType type = WdStoryType.wdMainTextStory, string text = "")
        {
            Document = document;
            Type = type;
            Text.Append(text);
        }

        public Span Track(int start, int end)
        {
            var span = new Span(start, end);
            if (_spans.Count > 256) _spans.RemoveAll(w => !w.TryGetTarget(out _));
            _spans.Add(new WeakReference<Span>(span));
            return span;
        }

        public int Length => Text.Length;

        public string Get(int start, int end)
        {
            start = Math.Max(0, Math.Min(start, Length));
            end = Math.Max(start, Math.Min(end, Length));
            return Text.ToString(start, end - start);
        }

        /// <summary>Replaces [start, end) with text; spans after it move, spans inside it shrink to its edges, and an empty
        /// span at the insertion point takes the inserted text (as an empty content control does).</summary>
        public void Replace(int start, int end, string text)
        {
            text = text ?? "";
            start = Math.Max(0, Math.Min(start, Length));
            end = Math.Max(start, Math.Min(end, Length));
            Text.Remove(start, end - start).Insert(start, text);
            int delta = text.Length - (end - start);
            foreach (var w in _spans)
            {
                if (!w.TryGetTarget(out var s)) continue;
                bool empty = s.Start == s.End;
                s.Start = s.Start <= start ? s.Start : s.Start >= end ? s.Start + delta : start;
                if (s.End < start || (s.End == start && !(empty && end == start))) { }
                else if (s.End >= end) s.End += delta;
                else s.End = end + delta;
                if (s.End < s.Start) s.End = s.Start;
            }
            if (Document != null) Document.Saved = false;
        }
    }
}
