// Stand-in for Word's file formats: a document is written as plain XML of what the stand-in holds (text, fields, tables,
// content controls, bookmarks, highlights, languages and proofing, revisions, variables, custom XML parts) and read
// back; any other file opens as plain text. The HTML formats get the text as paragraphs, the PDF format as lines on pages.
using System;
using System.Collections.Generic;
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
                doc.Languages.Where(l => l.Range.Story == doc.Main).Select(l => new XElement("language",
                    new XAttribute("start", l.Range.Start), new XAttribute("end", l.Range.End), new XAttribute("id", l.Language))),
                doc.Proofing.Where(p => p.Range.Story == doc.Main).Select(p => new XElement("noProofing",
                    new XAttribute("start", p.Range.Start), new XAttribute("end", p.Range.End), new XAttribute("value", p.NoProofing))),
                doc.Revisions.Select(r => new XElement("revision", new XAttribute("start", r.Range.Start), new XAttribute("end", r.Range.End),
                    new XAttribute("type", r.Inserted ? "insert" : "delete"))),
                doc.VariableMap.Select(v => new XElement("variable", new XAttribute("name", v.Key), v.Value)),
                doc.CustomXMLParts.Items.Select(p => new XElement("customXml", new XAttribute("id", p.Id), p.XML)));
            new XDocument(root).Save(path);
        }

        /// <summary>The HTML formats: the text as paragraphs.</summary>
        public static void WriteHtml(Document doc, string path) =>
            File.WriteAllText(path, new XElement("html", new XElement("body",
                doc.Main.Text.ToString().Replace("\a", "").Split('\r').Select(p => new XElement("p", p)))).ToString());

        /// <summary>The PDF format: the text as lines on A4 pages in a standard font (Helvetica, not embedded); one byte a
        /// character (ISO-8859-1), so the lengths and offsets are counted in characters.</summary>
        public static void WritePdf(Document doc, string path)
        {
            var lines = doc.Main.Text.ToString().Replace("\a", "").TrimEnd('\r').Split('\r');
            var objects = new List<string> { "<< /Type /Catalog /Pages 2 0 R >>", null, "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>" };
            var kids = new List<string>();
            for (int first = 0; first < lines.Length; first += 50)
            {
                var content = "BT /F1 11 Tf 14 TL 56 786 Td " + string.Concat(lines.Skip(first).Take(50)
                    .Select(l => "(" + l.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)") + ") Tj T* ")) + "ET";
                objects.Add($"<< /Length {content.Length} >>\nstream\n{content}\nendstream");
                objects.Add($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents {objects.Count} 0 R >>");
                kids.Add($"{objects.Count} 0 R");
            }
            objects[1] = $"<< /Type /Pages /Kids [{string.Join(" ", kids)}] /Count {kids.Count} >>";
            var pdf = new System.Text.StringBuilder("%PDF-1.4\n");
            var offsets = new List<int>();
            for (int i = 0; i < objects.Count; i++)
            {
                offsets.Add(pdf.Length);
                pdf.Append($"{i + 1} 0 obj\n{objects[i]}\nendobj\n");
            }
            int xref = pdf.Length;
            pdf.Append($"xref\n0 {objects.Count + 1}\n0000000000 65535 f \n").Append(string.Concat(offsets.Select(o => $"{o:D10} 00000 n \n")));
            pdf.Append($"trailer\n<< /Size {objects.Count + 1} /Root 1 0 R >>\nstartxref\n{xref}\n%%EOF\n");
            File.WriteAllBytes(path, System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(pdf.ToString()));
        }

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
            foreach (var l in root.Elements("language"))
                doc.Languages.Add((new Range(doc.Main, (int)l.Attribute("start"), (int)l.Attribute("end")), (WdLanguageID)Enum.Parse(typeof(WdLanguageID), (string)l.Attribute("id"))));
            foreach (var p in root.Elements("noProofing"))
                doc.Proofing.Add((new Range(doc.Main, (int)p.Attribute("start"), (int)p.Attribute("end")), (int)p.Attribute("value")));
            foreach (var r in root.Elements("revision"))
                doc.Revisions.Add((new Range(doc.Main, (int)r.Attribute("start"), (int)r.Attribute("end")), (string)r.Attribute("type") == "insert"));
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
