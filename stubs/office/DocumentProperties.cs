// Stand-in for Office's document properties and COM add-in list (Microsoft.Office.Core): built-in and custom
// properties held in memory, by name or by Word's built-in number; only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    public partial class DocumentProperties : IEnumerable
    {
        /// <summary>Word's built-in properties in the order of their numbers (WdBuiltInProperty, 1-based).</summary>
        private static readonly string[] BuiltInNames =
        {
            "Title", "Subject", "Author", "Keywords", "Comments", "Template", "Last Author", "Revision Number", "Application Name",
            "Last Print Date", "Creation Date", "Last Save Time", "Total Editing Time", "Number of Pages", "Number of Words",
            "Number of Characters", "Security", "Category", "Format", "Manager", "Company",
        };

        private readonly List<DocumentProperty> _items = new List<DocumentProperty>();

        /// <summary>The built-in set when builtIn, else an empty custom set.</summary>
        public DocumentProperties(bool builtIn)
        {
            if (builtIn) _items.AddRange(BuiltInNames.Select(n => new DocumentProperty(this, n, null)));
        }

        public int Count => _items.Count;

        public DocumentProperty this[object Index] => Index is string name
            ? _items.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw new COMException("Invalid document property name: " + name)
            : _items[Convert.ToInt32(Index) - 1];

        public DocumentProperty Add(string Name, bool LinkToContent, object Type = null, object Value = null, object LinkSource = null)
        {
            var p = new DocumentProperty(this, Name, Value);
            _items.Add(p);
            return p;
        }

        internal void Remove(DocumentProperty p) => _items.Remove(p);
        public IEnumerator GetEnumerator() => _items.ToList().GetEnumerator();
    }

    public partial class DocumentProperty
    {
        private readonly DocumentProperties _owner;
        internal DocumentProperty(DocumentProperties owner, string name, object value) { _owner = owner; Name = name; Value = value; }

        public string Name { get; }
        public object Value { get; set; }
        public void Delete() => _owner.Remove(this);
    }

    /// <summary>The COM add-ins loaded in the host; the stand-in loads none besides the one being run.</summary>
    public partial class COMAddIns : IEnumerable
    {
        private readonly List<COMAddIn> _items = new List<COMAddIn>();
        public int Count => _items.Count;

        public COMAddIn this[object Index] => Index is string progId
            ? _items.FirstOrDefault(a => a.ProgId == progId) ?? throw new COMException("The add-in " + progId + " is not loaded.")
            : _items[Convert.ToInt32(Index) - 1];

        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class COMAddIn
    {
        public string ProgId { get; internal set; }
        public bool Connect { get; set; }
        public object Object { get; set; }
    }
}
