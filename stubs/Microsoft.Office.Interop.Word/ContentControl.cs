// Stand-in for Word's content controls and their XML mapping (Microsoft.Office.Interop.Word): controls over spans
// of the document's text, bound to custom XML nodes (a mapping whose part is deleted finds its data in the part of the
// same root namespace, as Word's data binding does); only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    public partial class ContentControls : IEnumerable
    {
        private readonly Document _doc;
        private readonly List<ContentControl> _items;

        internal ContentControls(Document doc, IEnumerable<ContentControl> items)
        {
            _doc = doc;
            _items = items.OrderBy(c => c.Anchor.Start).ToList();
        }

        public int Count => _items.Count;

        public ContentControl this[object Index] =>
            Index is string id ? _items.FirstOrDefault(c => c.ID == id) : _items[Convert.ToInt32(Index) - 1];

        public ContentControl Add(WdContentControlType Type = WdContentControlType.wdContentControlRichText, object Range = null)
        {
            var range = Range as Range;
            if (range == null)
            {
                var sel = _doc.Application?.Selection;
                range = sel != null && sel.Story == _doc.Main ? sel.Range : new Range(_doc.Main, 0, 0);
            }
            var cc = new ContentControl(_doc, Type, range.Story, range.Start, range.End);
            _doc.Controls.Add(cc);
            return cc;
        }

        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class ContentControl
    {
        private static int _nextId = 1000;
        private readonly Document _doc;
        internal readonly Range Anchor;

        internal ContentControl(Document doc, WdContentControlType type, Story story, int start, int end)
        {
            _doc = doc;
            Type = type;
            Anchor = new Range(story, start, end);
            ID = (++_nextId).ToString();
            XMLMapping = new XMLMapping(this);
        }

        public string ID { get; }
        public WdContentControlType Type { get; set; }
        public string Tag { get; set; }
        public string Title { get; set; }
        public bool LockContentControl { get; set; }
        public bool LockContents { get; set; }
        public bool MultiLine { get; set; }
        public bool Temporary { get; set; }
        public bool Checked { get; set; }
        public WdColor Color { get; set; } = WdColor.wdColorAutomatic;
        public WdContentControlAppearance Appearance { get; set; }
        public XMLMapping XMLMapping { get; }
        internal string Placeholder;
        public bool ShowingPlaceholderText => Anchor.Start == Anchor.End && Placeholder != null;
        public Application Application => _doc.Application;

        /// <summary>A repeating section's items: each table row it spans, else its whole content.</summary>
        public RepeatingSectionItemColl RepeatingSectionItems
        {
            get
            {
                var table = _doc.TableList.FirstOrDefault(t => t.Overlaps(Anchor));
                var rows = table == null ? new List<Range>() : table.Grid.Select(r => new Range(table.Story, r.First().Start, r.Last().End)).Where(r => r.Start < Anchor.End && r.End > Anchor.Start).ToList();
                return new RepeatingSectionItemColl(rows.Count > 0 ? rows : new List<Range> { Range });
            }
        }

        /// <summary>The control's content: a new range each time, as in Word.</summary>
        public Range Range => Anchor.Duplicate;

        public ContentControl ParentContentControl => _doc.Controls
            .Where(c => c != this && c.Anchor.Story == Anchor.Story && c.Anchor.Start <= Anchor.Start && c.Anchor.End >= Anchor.End)
            .OrderBy(c => c.Anchor.End - c.Anchor.Start).FirstOrDefault();

        public void SetPlaceholderText(object BuildingBlock = null, object Range = null, object Text = null) =>
            Placeholder = Text as string ?? (Range as Range)?.Text;

        public void Delete(bool DeleteContents = false)
        {
            if (LockContentControl) throw new System.Runtime.InteropServices.COMException("The content control is locked.");
            if (DeleteContents) Anchor.Delete();
            _doc.Controls.Remove(this);
        }
    }

    public partial class RepeatingSectionItemColl : IEnumerable
    {
        private readonly List<RepeatingSectionItem> _items;
        internal RepeatingSectionItemColl(IEnumerable<Range> ranges) { _items = ranges.Select(r => new RepeatingSectionItem(r)).ToList(); }

        public int Count => _items.Count;
        public RepeatingSectionItem this[int Index] => _items[Index - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class RepeatingSectionItem
    {
        private readonly Range _range;
        internal RepeatingSectionItem(Range range) { _range = range; }
        public Range Range => _range.Duplicate;
    }

    /// <summary>The binding of a content control to a node of a custom XML part.</summary>
    public partial class XMLMapping
    {
        private readonly ContentControl _cc;
        private string _prefixes;

        internal XMLMapping(ContentControl cc) { _cc = cc; }

        public bool IsMapped => CustomXMLPart != null && XPath != null;
        public string XPath { get; private set; }
        public string PrefixMappings => _prefixes ?? "";
        private CustomXMLPart _part;

        /// <summary>The part the control was mapped to while the document holds it; once that part is gone, as in Word's data
        /// binding, the document's part whose root namespace the mapping's prefixes name (the control is bound to it from then on).</summary>
        public CustomXMLPart CustomXMLPart
        {
            get
            {
                if (_part == null || _part.Parts.Items.Contains(_part)) return _part;
                var namespaces = CustomXMLPrefixMappings.ParsePrefixes(_prefixes).Select(p => p.Value).ToList();
                return _part = _cc.Anchor.Document.CustomXMLParts.Items.FirstOrDefault(p => namespaces.Contains(p.NamespaceURI)) ?? _part;
            }
            private set => _part = value;
        }
        public CustomXMLNode CustomXMLNode => IsMapped ? Find() : null;

        public bool SetMapping(string XPath, string PrefixMapping = "", CustomXMLPart Source = null)
        {
            if (Source == null) return false;
            CustomXMLPart = Source;
            this.XPath = XPath;
            _prefixes = PrefixMapping;
            Refresh();
            return true;
        }

        public void Delete()
        {
            CustomXMLPart = null;
            XPath = null;
            _prefixes = null;
        }

        private CustomXMLNode Find() => CustomXMLPart.Wrap(CustomXMLPart.Xml.SelectSingleNode(XPath, CustomXMLPart.NamespaceManager.Resolver(_prefixes)));

        /// <summary>The bound node when it holds a value (a leaf), which Word shows in and takes from the control;
        /// repeating sections and groups map to containers and show no text of their own.</summary>
        internal CustomXMLNode ValueNode()
        {
            if (!IsMapped || !CustomXMLPart.Parts.Items.Contains(CustomXMLPart)) return null;
            if (_cc.Type == WdContentControlType.wdContentControlRepeatingSection || _cc.Type == WdContentControlType.wdContentControlGroup) return null;
            var node = Find();
            return node == null || node.Node.SelectSingleNode("*") != null ? null : node;
        }

        /// <summary>Word shows the bound node's text in the control; a part that is gone leaves the text as it is.</summary>
        internal void Refresh()
        {
            var node = ValueNode();
            if (node == null) return;
            if (_cc.Type == WdContentControlType.wdContentControlCheckBox)
            {
                _cc.Checked = string.Equals(node.Text, "true", StringComparison.OrdinalIgnoreCase) || node.Text == "1";
                return;
            }
            if (_cc.Range.Text != node.Text) _cc.Anchor.Text = node.Text;
        }
    }
}
