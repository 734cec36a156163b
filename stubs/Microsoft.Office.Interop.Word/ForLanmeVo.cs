// Stand-in for the Word members the Wordbill tables (020_LanmeVo) call (Microsoft.Office.Interop.Word): table and
// range styles, a table's ID, a row's heading setting, and Range.InsertXML of a flat OPC package holding tables.
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Word
{
    public partial class Table
    {
        public string ID { get; set; }
        public object Style { get; set; }
    }

    public partial class Row
    {
        public int HeadingFormat { get; set; }
    }

    public partial class Range
    {
        private static readonly XNamespace W = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";

        public object Style { get; set; }

        /// <summary>Puts the package's body over the range, as Word does: each w:tbl becomes a table (cell text from
        /// its paragraphs' w:t runs), each w:p a paragraph, but the last paragraph's mark merges into the paragraph
        /// at the range. XML without a body goes in as its text.</summary>
        public void InsertXML(string XML)
        {
            var body = XElement.Parse(XML).Descendants(W + "body").FirstOrDefault();
            if (body == null) { InsertXML(XML, null); return; }
            // Word drops a table whose text was deleted; here such a table is known by cells no longer ending in "\r\a".
            Document.TableList.RemoveAll(t => t.Grid.SelectMany(r => r).Any(c => c.End - c.Start < 2 || c.Story.Get(c.End - 2, c.End) != "\r\a"));
            int start = Start, pos = Start;
            Text = "";
            var last = body.Elements().LastOrDefault();
            foreach (var block in body.Elements())
            {
                var at = new Range(Story, pos, pos);
                if (block.Name == W + "tbl")
                {
                    var rows = block.Elements(W + "tr").Select(r => r.Elements(W + "tc").ToList()).ToList();
                    var table = new Tables(Document, Enumerable.Empty<Table>()).Add(at, rows.Count, rows.Max(r => r.Count));
                    for (int r = 0; r < rows.Count; r++)
                        for (int c = 0; c < rows[r].Count; c++)
                            table.Cell(r + 1, c + 1).Range.Text = string.Join("\r", rows[r][c].Elements(W + "p").Select(ParagraphText));
                    pos = table.Range.End;
                }
                else if (block.Name == W + "p")
                {
                    at.Text = ParagraphText(block) + (block == last ? "" : "\r");
                    pos = at.End;
                }
            }
            SetRange(start, pos);
        }

        private static string ParagraphText(XElement paragraph) => string.Concat(paragraph.Descendants(W + "t").Select(t => t.Value));
    }
}
