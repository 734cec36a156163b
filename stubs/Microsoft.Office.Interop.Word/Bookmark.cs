// Stand-in for Word's bookmarks (Microsoft.Office.Interop.Word): named spans of the document's text; only the
// members the parts call.
using System;
using System.Collections;
using System.Linq;

namespace Microsoft.Office.Interop.Word
{
    public partial class Bookmarks : IEnumerable
    {
        private readonly Document _doc;
        private readonly Range _within;

        internal Bookmarks(Document doc, Range within) { _doc = doc; _within = within; }

        private System.Collections.Generic.List<Bookmark> Items => _doc.BookmarkMap
            .Where(b => _within == null || b.Value.InRange(_within))
            .OrderBy(b => b.Value.Start).Select(b => new Bookmark(_doc, b.Key)).ToList();

        public int Count => Items.Count;

        public Bookmark this[object Index] => Index is string name
            ? (_doc.BookmarkMap.ContainsKey(name) ? new Bookmark(_doc, name) : throw new System.Runtime.InteropServices.COMException("The requested member of the collection does not exist."))
            : Items[Convert.ToInt32(Index) - 1];


        public bool Exists(string Name) => Items.Any(b => string.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase));

        public Bookmark Add(string Name, object Range = null)
        {
            var range = Range as Range ?? _doc.Application.Selection.Range;
            _doc.BookmarkMap[Name] = range.Duplicate;
            return new Bookmark(_doc, Name);
        }

        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public partial class Bookmark
    {
        private readonly Document _doc;
        internal Bookmark(Document doc, string name) { _doc = doc; Name = _doc.BookmarkMap.Keys.First(k => string.Equals(k, name, StringComparison.OrdinalIgnoreCase)); }

        public string Name { get; }
        public Range Range => _doc.BookmarkMap[Name].Duplicate;
        public int Start => _doc.BookmarkMap[Name].Start;
        public int End => _doc.BookmarkMap[Name].End;
        public void Select() => Range.Select();
        public void Delete() => _doc.BookmarkMap.Remove(Name);
    }
}
