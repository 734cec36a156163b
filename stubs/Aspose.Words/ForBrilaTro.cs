// Stand-in for Aspose.Words, the members the automation core (007, RapidPay tables) calls beyond the others
// here: tables, rows, cells and paragraphs as nodes, bookmarks, and a DocumentBuilder that moves to a
// paragraph or the first-page footer and inserts paragraphs and simple HTML (tables, paragraphs, text),
// over DocumentFormat.OpenXml; and FileFormatUtil, which tells an encrypted document by its file header.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    /// <summary>What a file is: an encrypted Word file is an OLE compound file holding an encrypted package.</summary>
    public class FileFormatInfo
    {
        public bool IsEncrypted { get; internal set; }
    }

    public static class FileFormatUtil
    {
        public static FileFormatInfo DetectFileFormat(string fileName)
        {
            var head = new byte[4];
            using (var stream = System.IO.File.OpenRead(fileName)) stream.Read(head, 0, 4);
            var ole = head[0] == 0xD0 && head[1] == 0xCF && head[2] == 0x11 && head[3] == 0xE0;
            return new FileFormatInfo { IsEncrypted = ole && fileName.EndsWith("x", System.StringComparison.OrdinalIgnoreCase) };
        }
    }

    public enum HeaderFooterType { HeaderFirst, HeaderPrimary, HeaderEven, FooterFirst, FooterPrimary, FooterEven }

    public partial class Node
    {
        private static Node WrapTyped(OpenXmlElement element)
        {
            switch (element)
            {
                case W.Table t: return new Tables.Table(t);
                case W.TableRow r: return new Tables.Row(r);
                case W.TableCell c: return new Tables.Cell(c);
                case W.Paragraph p: return new Paragraph(p);
                default: return null;
            }
        }

        public CompositeNode GetAncestor(NodeType nodeType)
        {
            for (var parent = Element?.Parent; parent != null; parent = parent.Parent)
                if (NodeCollection.IsOfType(parent, nodeType)) return Wrap(parent) as CompositeNode;
            return null;
        }

        /// <summary>The text of the node, each paragraph ended by "\r".</summary>
        public string GetText() => Element == null ? "" :
            string.Concat((Element is W.Paragraph ? new[] { Element } : Element.Descendants<W.Paragraph>().Cast<OpenXmlElement>()).Select(p => p.InnerText + "\r"));
    }

    public partial class NodeCollection
    {
        internal static bool IsOfType(OpenXmlElement element, NodeType nodeType)
        {
            switch (nodeType)
            {
                case NodeType.Table: return element is W.Table;
                case NodeType.Row: return element is W.TableRow;
                case NodeType.Cell: return element is W.TableCell;
                case NodeType.Paragraph: return element is W.Paragraph;
                default: return element is W.SdtElement;
            }
        }
    }

    public class Paragraph : CompositeNode
    {
        public Paragraph(Document doc) : base(new W.Paragraph()) { }
        internal Paragraph(OpenXmlElement element) : base(element) { }

        public ParagraphFormat ParagraphFormat => new ParagraphFormat((W.Paragraph)Element);
        public bool IsEndOfCell => Element.Parent is W.TableCell cell && cell.Elements<W.Paragraph>().LastOrDefault() == Element;
    }

    public class ParagraphFormat
    {
        private readonly W.Paragraph paragraph;
        internal ParagraphFormat(W.Paragraph paragraph) { this.paragraph = paragraph; }

        public bool KeepWithNext
        {
            get => paragraph.ParagraphProperties?.KeepNext != null;
            set
            {
                var props = paragraph.ParagraphProperties ?? paragraph.PrependChild(new W.ParagraphProperties());
                props.KeepNext = value ? new W.KeepNext() : null;
            }
        }
    }

    public partial class Range
    {
        public BookmarkCollection Bookmarks => new BookmarkCollection(elements);
    }

    public class Bookmark
    {
        internal Bookmark(W.BookmarkStart start) { BookmarkStart = new Node(start); Name = start.Name; }
        public Node BookmarkStart { get; }
        public string Name { get; }
    }

    public class BookmarkCollection
    {
        private readonly IEnumerable<OpenXmlElement> elements;
        internal BookmarkCollection(IEnumerable<OpenXmlElement> elements) { this.elements = elements; }

        private W.BookmarkStart Find(string name) => elements.SelectMany(e => e.Descendants<W.BookmarkStart>()).FirstOrDefault(b => b.Name == name);

        public Bookmark this[string name] => Find(name) is W.BookmarkStart start ? new Bookmark(start) : null;

        /// <summary>Removes the bookmark (its start and end), keeping what it marked.</summary>
        public void Remove(string name)
        {
            var start = Find(name);
            if (start == null) return;
            foreach (var end in elements.SelectMany(e => e.Descendants<W.BookmarkEnd>()).Where(b => b.Id == start.Id).ToList()) end.Remove();
            start.Remove();
        }
    }

    public class DocumentBuilder
    {
        private readonly Document document;
        private OpenXmlElement paragraph;

        public DocumentBuilder(Document doc)
        {
            document = doc;
            var body = doc.Package.MainDocumentPart.Document.Body;
            paragraph = body.Elements<W.Paragraph>().LastOrDefault() ?? body.AppendChild(new W.Paragraph());
            CurrentStory = new CompositeNode(body);
        }

        public CompositeNode CurrentStory { get; private set; }

        public void MoveTo(Node node)
        {
            paragraph = node.Element;
            CurrentStory = new CompositeNode(node.Element.Ancestors().LastOrDefault() ?? node.Element);
        }

        /// <summary>Moves to the end of the header or footer of that kind, making it first where none is.</summary>
        public void MoveToHeaderFooter(HeaderFooterType type)
        {
            var main = document.Package.MainDocumentPart;
            var sectionProps = main.Document.Body.Elements<W.SectionProperties>().LastOrDefault() ?? main.Document.Body.AppendChild(new W.SectionProperties());
            var kind = type == HeaderFooterType.FooterFirst || type == HeaderFooterType.HeaderFirst ? W.HeaderFooterValues.First
                : type == HeaderFooterType.FooterEven || type == HeaderFooterType.HeaderEven ? W.HeaderFooterValues.Even : W.HeaderFooterValues.Default;
            var footer = type.ToString().StartsWith("Footer");
            OpenXmlCompositeElement story = null;
            var reference = footer ? sectionProps.Elements<W.FooterReference>().FirstOrDefault(r => r.Type != null && r.Type.Value == kind)?.Id?.Value
                                   : sectionProps.Elements<W.HeaderReference>().FirstOrDefault(r => r.Type != null && r.Type.Value == kind)?.Id?.Value;
            if (reference != null) story = footer ? (OpenXmlCompositeElement)((FooterPart)main.GetPartById(reference)).Footer : ((HeaderPart)main.GetPartById(reference)).Header;
            if (story == null)
            {
                if (footer)
                {
                    var part = main.AddNewPart<FooterPart>();
                    part.Footer = new W.Footer(new W.Paragraph());
                    sectionProps.PrependChild(new W.FooterReference { Type = kind, Id = main.GetIdOfPart(part) });
                    story = part.Footer;
                }
                else
                {
                    var part = main.AddNewPart<HeaderPart>();
                    part.Header = new W.Header(new W.Paragraph());
                    sectionProps.PrependChild(new W.HeaderReference { Type = kind, Id = main.GetIdOfPart(part) });
                    story = part.Header;
                }
                if (kind == W.HeaderFooterValues.First && sectionProps.GetFirstChild<W.TitlePage>() == null) sectionProps.AppendChild(new W.TitlePage());
            }
            paragraph = story.Elements<W.Paragraph>().LastOrDefault() ?? story.AppendChild(new W.Paragraph());
            CurrentStory = new CompositeNode(story);
        }

        public Paragraph InsertParagraph()
        {
            var added = paragraph.InsertAfterSelf(new W.Paragraph());
            paragraph = added;
            return new Paragraph(added);
        }

        /// <summary>
        /// Inserts XHTML before the current paragraph: tables (tr, td, th) become tables, p, div, li and br
        /// start paragraphs, and other text goes in as it stands. Text that is not well-formed XML goes in as one paragraph.
        /// </summary>
        public void InsertHtml(string html, bool useBuilderFormatting)
        {
            List<OpenXmlElement> blocks;
            try { blocks = Blocks(XElement.Parse("<root>" + html + "</root>")).ToList(); }
            catch (System.Xml.XmlException) { blocks = new List<OpenXmlElement> { TextParagraph(html) }; }
            foreach (var block in blocks) paragraph.InsertBeforeSelf(block);
        }

        private static IEnumerable<OpenXmlElement> Blocks(XElement container)
        {
            var text = new List<string>();
            foreach (var node in container.Nodes())
            {
                var element = node as XElement;
                var name = element?.Name.LocalName.ToLowerInvariant();
                if (name == "table" || name == "p" || name == "div" || name == "li" || name == "br" || name == "ul" || name == "ol" || name == "tbody")
                {
                    if (text.Count > 0) { yield return TextParagraph(string.Concat(text)); text.Clear(); }
                    if (name == "table") yield return Table(element);
                    else if (name == "br") continue;
                    else if (element.Elements().Any(e => e.Name.LocalName == "table" || e.Name.LocalName == "p" || e.Name.LocalName == "li")) foreach (var inner in Blocks(element)) yield return inner;
                    else yield return TextParagraph(element.Value);
                }
                else text.Add(element != null ? element.Value : (node as XText)?.Value ?? "");
            }
            if (text.Any(t => t.Trim().Length > 0)) yield return TextParagraph(string.Concat(text));
        }

        private static W.Table Table(XElement table)
        {
            var result = new W.Table(new W.TableProperties(new W.TableWidth { Type = W.TableWidthUnitValues.Auto }));
            foreach (var row in table.Descendants().Where(e => e.Name.LocalName.ToLowerInvariant() == "tr"))
            {
                var wordRow = new W.TableRow();
                foreach (var cell in row.Elements().Where(e => e.Name.LocalName.ToLowerInvariant() == "td" || e.Name.LocalName.ToLowerInvariant() == "th"))
                {
                    var paragraphs = Blocks(cell).ToList();
                    wordRow.AppendChild(new W.TableCell(paragraphs.Count > 0 ? paragraphs : new List<OpenXmlElement> { new W.Paragraph() }));
                }
                result.AppendChild(wordRow);
            }
            return result;
        }

        private static W.Paragraph TextParagraph(string text) =>
            new W.Paragraph(new W.Run(new W.Text(System.Net.WebUtility.HtmlDecode(text ?? "").Trim()) { Space = SpaceProcessingModeValues.Preserve }));
    }
}

namespace Aspose.Words.Tables
{
    public class Table : CompositeNode
    {
        internal Table(OpenXmlElement element) : base(element) { }
        public RowCollection Rows => new RowCollection(Element);
        public Row LastRow => Element.Elements<W.TableRow>().LastOrDefault() is W.TableRow row ? new Row(row) : null;
    }

    public class RowCollection : IEnumerable<Row>
    {
        private readonly OpenXmlElement table;
        internal RowCollection(OpenXmlElement table) { this.table = table; }
        public int Count => table.Elements<W.TableRow>().Count();
        public IEnumerator<Row> GetEnumerator() => table.Elements<W.TableRow>().Select(r => new Row(r)).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Row : CompositeNode
    {
        internal Row(OpenXmlElement element) : base(element) { }
        public bool IsLastRow => Element.Parent?.Elements<W.TableRow>().LastOrDefault() == Element;
    }

    public class Cell : CompositeNode
    {
        internal Cell(OpenXmlElement element) : base(element) { }
        public Row ParentRow => Element.Parent is W.TableRow row ? new Row(row) : null;
        public IEnumerable<Paragraph> Paragraphs => Element.Elements<W.Paragraph>().Select(p => new Paragraph(p)).ToList();
    }
}
