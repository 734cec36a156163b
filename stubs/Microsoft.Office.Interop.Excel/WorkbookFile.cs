// Stand-in for Excel's file formats: a workbook is written as plain XML of what the stand-in holds (sheets and their
// cells, defined names, custom XML parts) and read back; any other file opens as one sheet of comma-separated values.
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Excel
{
    internal static class WorkbookFile
    {
        public static void Write(Workbook wb, string path)
        {
            var root = new XElement("workbook",
                wb.Worksheets.Items.Select(s => new XElement("sheet", new XAttribute("name", s.Name),
                    s.Values.OrderBy(v => v.Key.Row).ThenBy(v => v.Key.Column).Select(v => new XElement("cell",
                        new XAttribute("row", v.Key.Row), new XAttribute("column", v.Key.Column), Convert.ToString(v.Value))))),
                wb.Names.Items.Select(n => new XElement("name", new XAttribute("name", n.Name), n.RefersTo)),
                wb.CustomXMLParts.Items.Select(p => new XElement("customXml", p.XML)));
            new XDocument(root).Save(path);
        }

        public static void Read(Workbook wb, string path)
        {
            XElement root = null;
            try { root = XDocument.Load(path).Root; } catch (Exception) { }
            if (root == null || root.Name != "workbook")
            {
                var sheet = (Worksheet)wb.Worksheets.Add();
                var lines = File.ReadAllLines(path);
                for (int r = 0; r < lines.Length; r++)
                {
                    var cells = lines[r].Split(',');
                    for (int c = 0; c < cells.Length; c++)
                        if (cells[c].Length > 0) sheet.Values[(r + 1, c + 1)] = cells[c];
                }
            }
            else
            {
                foreach (var s in root.Elements("sheet"))
                {
                    var sheet = (Worksheet)wb.Worksheets.Add();
                    sheet.Name = (string)s.Attribute("name");
                    foreach (var c in s.Elements("cell")) sheet.Values[((int)c.Attribute("row"), (int)c.Attribute("column"))] = c.Value;
                }
                foreach (var n in root.Elements("name")) wb.Names.Add((string)n.Attribute("name"), n.Value);
                foreach (var p in root.Elements("customXml")) wb.CustomXMLParts.Add(p.Value);
            }
            wb.Activate(wb.Worksheets.Items.First());
            wb.Saved = true;
        }
    }
}
