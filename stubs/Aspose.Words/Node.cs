// Stand-in for Aspose.Words nodes (Node, CompositeNode, NodeCollection, NodeType, Range), with only the members
// the parts call, over the elements of an OpenXml document.
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    public enum NodeType
    {
        StructuredDocumentTag, Table, Row, Cell, Paragraph
    }

    public partial class Node
    {
        internal Node(OpenXmlElement element)
        {
            Element = element;
        }

        internal OpenXmlElement Element { get; }

        public CompositeNode ParentNode => Wrap(Element?.Parent) as CompositeNode;

        public virtual Range Range => new Range(new[] { Element });

        public void Remove()
        {
            Element.Remove();
        }

        internal static Node Wrap(OpenXmlElement element)
        {
            if (element == null)
            {
                return null;
            }

            var typed = WrapTyped(element);
            if (typed != null)
            {
                return typed;
            }

            if (element is SdtElement)
            {
                return new Markup.StructuredDocumentTag(element);
            }

            return element is OpenXmlCompositeElement ? new CompositeNode(element) : new Node(element);
        }
    }

    public partial class CompositeNode : Node
    {
        internal CompositeNode(OpenXmlElement element) : base(element)
        {
        }

        public virtual Node FirstChild => Wrap(Element.FirstChild);

        public virtual bool HasChildNodes => Element.HasChildren;

        /// <summary>Moves newChild (out of wherever it stands) to just before refChild, a child of this node.</summary>
        public Node InsertBefore(Node newChild, Node refChild)
        {
            newChild.Element.Remove();
            Element.InsertBefore(newChild.Element, refChild.Element);
            return newChild;
        }

        public virtual NodeCollection GetChildNodes(NodeType nodeType, bool isDeep)
        {
            return new NodeCollection(new[] { Element }, nodeType, isDeep);
        }
    }

    /// <summary>A live list: each read looks at the document as it is now.</summary>
    public partial class NodeCollection
    {
        private readonly IEnumerable<OpenXmlElement> roots;
        private readonly bool isDeep;
        private readonly NodeType nodeType;

        internal NodeCollection(IEnumerable<OpenXmlElement> roots, NodeType nodeType, bool isDeep)
        {
            this.roots = roots;
            this.isDeep = isDeep;
            this.nodeType = nodeType;
        }

        private List<OpenXmlElement> Current => roots.SelectMany(r => isDeep ? r.Descendants() : r.Elements()).Where(e => IsOfType(e, nodeType)).ToList();

        public int Count => Current.Count;

        public Node this[int index] => Node.Wrap(Current[index]);
    }

    public partial class Range
    {
        private readonly IEnumerable<OpenXmlElement> elements;

        internal Range(IEnumerable<OpenXmlElement> elements)
        {
            this.elements = elements;
        }

        public Fields.FieldCollection Fields => new Fields.FieldCollection(elements);

        /// <summary>Replaces each occurrence of pattern within a paragraph, also where it spans several runs.</summary>
        public int Replace(string pattern, string replacement)
        {
            var count = 0;
            var paragraphs = elements.SelectMany(e => e is DocumentFormat.OpenXml.Wordprocessing.Paragraph ? new[] { e } : e.Descendants<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().Cast<OpenXmlElement>()).ToList();
            foreach (var paragraph in paragraphs)
            {
                var texts = paragraph.Descendants<Text>().ToList();
                var whole = string.Concat(texts.Select(t => t.Text));
                var from = 0;
                int at;
                while (pattern.Length > 0 && (at = whole.IndexOf(pattern, from, StringComparison.Ordinal)) >= 0)
                {
                    int pos = 0, end = at + pattern.Length;
                    var placed = false;
                    foreach (var text in texts)
                    {
                        int start = pos, stop = pos + text.Text.Length;
                        pos = stop;
                        if (stop <= at || start >= end)
                        {
                            continue;
                        }

                        text.Text = text.Text.Substring(0, Math.Max(at, start) - start) + (placed ? "" : replacement) + text.Text.Substring(Math.Min(end, stop) - start);
                        text.Space = SpaceProcessingModeValues.Preserve;
                        placed = true;
                    }

                    whole = whole.Substring(0, at) + replacement + whole.Substring(end);
                    from = at + replacement.Length;
                    count++;
                }
            }

            return count;
        }
    }
}
