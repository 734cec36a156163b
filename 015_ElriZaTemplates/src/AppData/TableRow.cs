/*
 * A table row with a string Id and a list of cell strings, one per column.
 */
using ElriZa.Content;
using ElriZa.Content.Enotes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Templates.AppData
{
    public class TableRow
    {
        /// <summary>
        /// Fills the row with empty strings, one per column, under a new GUID Id; zero or a
        /// negative count gives no cells.
        /// </summary>
        public TableRow(int numberOfColumns)
        {
            this.Id = Guid.NewGuid().ToString();
            this.Cells = new List<string>();
            for (int i = 0; i <= numberOfColumns - 1; i++)
            {
                this.Cells.Add(string.Empty);
            }
        }

        /// <summary>
        /// Keeps the given Id and copies the values into a new list, so later changes to either
        /// list do not affect the other.
        /// </summary>
        public TableRow(string id, List<string> values)
        {
            this.Id = id;
            this.Cells = new List<string>(values);
        }

        // unique id for this row
        public string Id { get; set; }

        public List<string> Cells { get; set; }

        /// <summary>
        /// The index must lie within Cells; List&lt;T&gt; throws ArgumentOutOfRangeException
        /// otherwise.
        /// </summary>
        public void UpdateValue(int columnIndex, string value)
        {
            this.Cells[columnIndex] = value;
        }

        /// <summary>
        /// The copy gets a new Id and its own list with the same cell values.
        /// </summary>
        public TableRow Copy()
        {
            var row = new TableRow(this.Cells.Count);
            row.Cells = new List<string>(this.Cells);
            return row;
        }
    }
}
