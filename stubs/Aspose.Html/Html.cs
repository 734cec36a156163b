// Stand-in for Aspose.Html, with only the members the parts call: an HTML document over HtmlAgilityPack,
// and a markdown converter for paragraphs and emphasis. License.SetLicense is a licence check: no file
// is a key, so it always throws as the toolkit does for a missing licence.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using Aspose.Html.Dom;

namespace Aspose.Html
{
    public class License
    {
        public void SetLicense(string licenseName)
        {
            throw new FileNotFoundException("Cannot find license '" + licenseName + "'.", licenseName);
        }
    }

    public class HTMLDocument : Document
    {
        public HTMLDocument(Stream stream, string baseUri)
            : base(Load(new StreamReader(stream).ReadToEnd()))
        {
        }

        internal HTMLDocument(string html) : base(Load(html))
        {
        }

        private static HtmlAgilityPack.HtmlDocument Load(string html)
        {
            var document = new HtmlAgilityPack.HtmlDocument();
            document.LoadHtml(html);
            if (document.DocumentNode.SelectSingleNode("//html") == null)
            {
                document.LoadHtml("<html><head></head><body>" + html + "</body></html>");
            }
            return document;
        }

        public bool StrictErrorChecking { get; set; }
        public Element Body => new Element(Html.DocumentNode.SelectSingleNode("//body"));
    }
}

namespace Aspose.Html.Converters
{
    public static class Converter
    {
        /// <summary>
        /// Blank-line separated paragraphs; ***, **/__, */_ and ~~ become bold-italic, bold,
        /// italic and strike-through.
        /// </summary>
        public static HTMLDocument ConvertMarkdown(Stream stream, string baseUri)
        {
            var markdown = new StreamReader(stream).ReadToEnd().Replace("\r\n", "\n");
            var html = new StringBuilder();
            foreach (var paragraph in Regex.Split(markdown, @"\n\s*\n").Where(p => p.Trim().Length > 0))
            {
                var text = HttpUtility.HtmlEncode(paragraph.Trim()).Replace("\n", "<br>");
                text = Regex.Replace(text, @"(\*\*\*|___)(.+?)\1", "<strong><em>$2</em></strong>");
                text = Regex.Replace(text, @"(\*\*|__)(.+?)\1", "<strong>$2</strong>");
                text = Regex.Replace(text, @"(\*|_)(.+?)\1", "<em>$2</em>");
                text = Regex.Replace(text, @"~~(.+?)~~", "<del>$1</del>");
                html.Append("<p>").Append(text).Append("</p>");
            }
            return new HTMLDocument("<html><head></head><body>" + html + "</body></html>");
        }
    }
}

namespace Aspose.Html.Dom
{
    public class Node
    {
        public const ushort ELEMENT_NODE = 1;
        public const ushort TEXT_NODE = 3;
        public const ushort COMMENT_NODE = 8;

        internal readonly HtmlAgilityPack.HtmlNode Html;

        internal Node(HtmlAgilityPack.HtmlNode node)
        {
            Html = node;
        }

        public ushort NodeType => Html.NodeType == HtmlAgilityPack.HtmlNodeType.Element ? ELEMENT_NODE
            : Html.NodeType == HtmlAgilityPack.HtmlNodeType.Text ? TEXT_NODE : COMMENT_NODE;

        public string NodeValue => NodeType == TEXT_NODE ? HttpUtility.HtmlDecode(Html.InnerText) : null;

        public IList<Node> ChildNodes => Html.ChildNodes.Select(n => n.NodeType == HtmlAgilityPack.HtmlNodeType.Element ? new Element(n) : new Node(n)).ToList();

        public void Normalize()
        {
        }
    }

    public class Element : Node
    {
        internal Element(HtmlAgilityPack.HtmlNode node) : base(node)
        {
        }

        public string OuterHTML => Html.OuterHtml;
    }

    public class Document : Node
    {
        internal new readonly HtmlAgilityPack.HtmlDocument Html;

        internal Document(HtmlAgilityPack.HtmlDocument document) : base(document.DocumentNode)
        {
            Html = document;
        }

        public Element DocumentElement => new Element(Html.DocumentNode.SelectSingleNode("//html"));
    }
}
