// Stand-in for Word's file formats: a document is written as plain XML of what the stand-in holds (text, fields,
// tables, content controls, bookmarks, highlights, variables, custom XML parts) and read back; any other file opens as plain
// text. The HTML formats get the text as paragraphs.
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Word
{
    internal static class DocumentFile
    {
        public static void Write(Document doc, string path)
        {
            var root = new XElement("document",
                new XElement("text", doc.Main.Text.ToString().Split('\a').SelectMany((t, i) => i == 0 ? new object[] { t } : new object[] { new XElement("cellMark"), t })),
                doc.FieldList.Where(f => f.Anchor.Story == doc.Main).Select(f => new XElement("field",
                    new XAttribute("start", f.Anchor.Start), new XAttribute("end", f.Anchor.End), new XAttribute("locked", f.Locked), f.Code.Text)),
                doc.TableList.Where(t => t.Story == doc.Main).Select(t => new XElement("table", t.Grid.Select(r => new XElement("row",
                    r.Select(c => new XElement("cell", new XAttribute("start", c.Start), new XAttribute("end", c.End))))))),
                doc.Controls.Select(c => new XElement("contentControl",
                    new XAttribute("start", c.Anchor.Start), new XAttribute("end", c.Anchor.End), new XAttribute("type", (int)c.Type),
                    new XAttribute("tag", c.Tag ?? ""), new XAttribute("title", c.Title ?? ""),
                    c.XMLMapping.IsMapped ? new XAttribute("xpath", c.XMLMapping.XPath) : null,
                    c.XMLMapping.IsMapped ? new XAttribute("prefixes", c.XMLMapping.PrefixMappings) : null,
                    c.XMLMapping.IsMapped ? new XAttribute("part", c.XMLMapping.CustomXMLPart.Id) : null)),
                doc.BookmarkMap.Select(b => new XElement("bookmark", new XAttribute("name", b.Key), new XAttribute("start", b.Value.Start), new XAttribute("end", b.Value.End))),
                doc.Highlights.Where(h => h.Range.Story == doc.Main).Select(h => new XElement("highlight",
                    new XAttribute("start", h.Range.Start), new XAttribute("end", h.Range.End), new XAttribute("color", h.Color))),
                doc.VariableMap.Select(v => new XElement("variable", new XAttribute("name", v.Key), v.Value)),
                doc.CustomXMLParts.Items.Select(p => new XElement("customXml", new XAttribute("id", p.Id), p.XML)));
            new XDocument(root).Save(path);
        }

        /// <summary>The HTML formats: the text as paragraphs.</summary>
        public static void WriteHtml(Document doc, string path) =>
            File.WriteAllText(path, new XElement("html", new XElement("body",
                doc.Main.Text.ToString().Replace("\a", "").Split('\r').Select(p => new XElement("p", p)))).ToString());

        public static void Read(Document doc, string path)
        {
            XElement root = null;
            try { root = XDocument.Load(path).Root; } catch (Exception) { }
            if (root == null || root.Name != "document")
            {
                doc.Main.Replace(0, doc.Main.Length, File.ReadAllText(path).Replace("\r\n", "\r").Replace('\n', '\r'));
                doc.Saved = true;
                return;
            }
            var text = root.Element("text");
            doc.Main.Replace(0, doc.Main.Length, text == null ? "" : string.Concat(text.Nodes().Select(n => n is XElement ? "\a" : ((XText)n).Value)));
            foreach (var f in root.Elements("field"))
            {
                var field = new Field(doc, doc.Main, (int)f.Attribute("start"), f.Value) { Locked = (bool)f.Attribute("locked") };
                field.Anchor.End = (int)f.Attribute("end");
                doc.FieldList.Add(field);
            }
            foreach (var t in root.Elements("table"))
            {
                var table = new Table(doc, doc.Main);
                foreach (var r in t.Elements("row"))
                    table.Grid.Add(r.Elements("cell").Select(c => new Range(doc.Main, (int)c.Attribute("start"), (int)c.Attribute("end"))).ToList());
                doc.TableList.Add(table);
            }
            var partIds = new System.Collections.Generic.Dictionary<string, Microsoft.Office.Core.CustomXMLPart>();
            foreach (var p in root.Elements("customXml"))
                partIds[(string)p.Attribute("id")] = doc.CustomXMLParts.Add(p.Value);
            foreach (var h in root.Elements("highlight"))
                doc.Highlights.Add((new Range(doc.Main, (int)h.Attribute("start"), (int)h.Attribute("end")), (WdColorIndex)Enum.Parse(typeof(WdColorIndex), (string)h.Attribute("color"))));
            foreach (var v in root.Elements("variable")) doc.VariableMap[(string)v.Attribute("name")] = v.Value;
            foreach (var b in root.Elements("bookmark"))
                doc.BookmarkMap[(string)b.Attribute("name")] = new Range(doc.Main, (int)b.Attribute("start"), (int)b.Attribute("end"));
            foreach (var c in root.Elements("contentControl"))
            {
                var cc = new ContentControl(doc, (WdContentControlType)(int)c.Attribute("type"), doc.Main, (int)c.Attribute("start"), (int)c.Attribute("end"))
                { Tag = (string)c.Attribute("tag"), Title = (string)c.Attribute("title") };
                doc.Controls.Add(cc);
                if (c.Attribute("xpath") != null && partIds.TryGetValue((string)c.Attribute("part"), out var part))
                    cc.XMLMapping.SetMapping((string)c.Attribute("xpath"), (string)c.Attribute("prefixes"), part);
            }
            doc.Saved = true;
        }
    }
}
