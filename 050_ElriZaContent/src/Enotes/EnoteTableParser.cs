/*
 * Reads eNote table XML into rows keyed by each row element's "__id" attribute. Each child element
 * of a row becomes a cell named by its local name, taking its "index" and "note" attribute values.
 * The string overload parses the text and hands the root element to the element overload.
 */
using System.Collections.Generic;
using System.Xml.Linq;

namespace ElriZa.Content.Enotes
{
    public class EnoteTableParser
    {
        public Dictionary<string, EnoteRow> Parse(string enoteTableXml)
        {
            XElement root = XElement.Parse(enoteTableXml);

            return Parse(root);
        }
        public Dictionary<string, EnoteRow> Parse(XElement enoteTableRoot)
        {
            Dictionary<string, EnoteRow> rows = new Dictionary<string, EnoteRow>();
            // Every child of the root counts as a row, whatever its element name.
            foreach (var row in enoteTableRoot.Elements())
            {
                EnoteRow enoteRow = ParseEnoteRow(row);
                // Dictionary.Add throws on a duplicate key, so two rows with the same "__id" make
                // the whole parse fail.
                rows.Add(enoteRow.Id, enoteRow);
            }
            return rows;
        }

        private EnoteRow ParseEnoteRow(XElement row)
        {
            EnoteRow enoteRow = new EnoteRow();
            // A row with no "__id" attribute gets null from Attribute, and reading Value then
            // throws.
            enoteRow.Id = row.Attribute("__id").Value;

            foreach (var col in row.Elements())
            {
                EnoteCell enoteCell = ParseEnoteCell(col);
                enoteRow.Cells.Add(enoteCell);
            }
            return enoteRow;
        }

        private EnoteCell ParseEnoteCell(XElement col)
        {
            EnoteCell cell = new EnoteCell();
            cell.Name = col.Name.LocalName;
            // The "index" and "note" attributes are both required, for the same reason as "__id".
            cell.Index = col.Attribute("index").Value;
            cell.Note = col.Attribute("note").Value;
            return cell;
        }
    }
}
