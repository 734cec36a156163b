/*
 * TableRow holds one row's cells by position, plus an Id. TableValue holds column names and their
 * data types as two parallel lists, and every row's Cells line up with them by index. AddColumn
 * and DeleteColumn change all three in step, and AddRow rejects value lists of the wrong length,
 * so index j means the same column everywhere. A table is identified by an XPath built only from
 * its name.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using Microsoft.VisualBasic;

namespace ElriZa.Templates.Editor
{
    /// <summary>
    /// Table row
    /// </summary>
    public class TableRow
    {
        /// <summary>
        /// Creates numberOfColumns empty cells with a fresh Id; a count of zero or less gives no
        /// cells.
        /// </summary>
        public TableRow(int numberOfColumns)
        {
            this.Id = Guid.NewGuid().ToString();
            this.Cells = new List<string>();
            for (int i = 0, loopTo = numberOfColumns - 1; i <= loopTo; i++)
                this.Cells.Add(string.Empty);
        }

        /// <summary>
        /// The values list is copied, so later changes to the caller's list do not reach the row.
        /// </summary>
        public TableRow(string id, List<string> values)
        {
            this.Id = id;
            this.Cells = new List<string>(values);
        }

        public string Id { get; set; }

        /// <summary>
        /// Values of table cells of this row
        /// </summary>
        public List<string> Cells { get; set; }
                

        public void UpdateValue(int columnIndex, string value)
        {
            this.Cells[columnIndex] = value;
        }

        /// <summary>
        /// Copies properties of one collection to another 
        /// </summary>
        public TableRow Copy()
        {
            // The count constructor gives the copy a new Id, and its cells are a separate list.
            // The serializer writes that new Id as __id.
            return new TableRow(this.Cells.Count) { Cells = new List<string>(this.Cells) };
        }

    }

    /// <summary>
    /// Table field value
    /// </summary>
    public class TableValue : TemplateItemBase, IEquatable<TableValue>, IComparable<TableValue>
    {
        private List<string> _ColumnNames;
        private List<string> _TemplateFieldDataTypes;
        public override string DisplayName
        {
            get
            {
                return "TemplateData/" + this.Name + "/item[1]";
            }
        }

        public override string XPath
        {
            get
            {                
                return TableValue.CreateXPath(this.Name);
            }
        }

        /// <summary>
        /// Rows of this table
        /// </summary>
        public List<TableRow> Rows { get; set; }
        /// <summary>
        /// Returns a fresh array on each call, so changing the array does not change the table.
        /// </summary>
        public string[] ColumnNames
        {
            get
            {
                return _ColumnNames.ToArray();
            }
        }

        public string[] TemplateFieldDataTypes
        {
            get
            {
                return _TemplateFieldDataTypes.ToArray();
            }
        }

        public TableValue()
        {
            this.Id = Guid.NewGuid().ToString();
            this.Rows = new List<TableRow>();
            this._ColumnNames = new List<string>();
            this._TemplateFieldDataTypes = new List<string>();
            TemplateFieldDataType = "Array";
        }

        /// <summary>
        /// Column names are copied. Without data types, each column gets "String", so three columns
        /// give three "String" entries. Unlike the parameterless constructor, this one leaves
        /// TemplateFieldDataType unset.
        /// </summary>
        public TableValue(string tableName, List<string> columnNames, List<string> templateFieldDataTypes = null)
        {
            this.Id = Guid.NewGuid().ToString();
            this.Name = tableName;
            this.Rows = new List<TableRow>();
            this._ColumnNames = new List<string>(columnNames);
            if (templateFieldDataTypes == null)
            {
                this._TemplateFieldDataTypes = new List<string>();
                for (int i = 0; i < _ColumnNames.Count; i++)
                    this._TemplateFieldDataTypes.Add("String");
            }
            else
                this._TemplateFieldDataTypes = new List<string>(templateFieldDataTypes);

        }

        /// <summary>
        /// The new name is checked against all current names, including originalName, so renaming a
        /// column to itself throws. Only the name at that position changes; its data type and cells
        /// stay. An unknown originalName makes IndexOf return -1, and RemoveAt then throws.
        /// </summary>
        public void RenameColumn(string originalName, string newName)
        {
            this.ValidateColumnName(newName);
            int index = this._ColumnNames.IndexOf(originalName);
            this._ColumnNames.RemoveAt(index);
            this._ColumnNames.Insert(index, newName);
        }

        public void AddColumn(string columnName, string dataType = "String")
        {
            this.ValidateColumnName(columnName);
            this._ColumnNames.Add(columnName);
            this._TemplateFieldDataTypes.Add(dataType);
            foreach (var row in this.Rows)
                row.Cells.Add(string.Empty);
        }

        /// <summary>
        /// An unknown column gives index -1, and the list indexer throws.
        /// </summary>
        public string GetColumnDataType(string columnName)
        {
            int index = this._ColumnNames.IndexOf(columnName);
            return this._TemplateFieldDataTypes[index];
        }

        /// <summary>
        /// An unknown column, or a row index past the end, returns an empty string instead of
        /// throwing. rowIndex must not be negative.
        /// </summary>
        public string GetCellValue(string columnName, int rowIndex)
        {
            var idx = this._ColumnNames.IndexOf(columnName);
            if (idx != -1 && this.Rows.Count > rowIndex)
            {
                var row = this.Rows[rowIndex];
                return row.Cells[idx];
            }
            else

                return string.Empty;
        }

        public void ValidateColumnName(string columnName)
        {
            if (this._ColumnNames.Contains(columnName))
                throw new ApplicationException("Column name already exists.");

            if (columnName.Contains(" "))
                throw new ApplicationException("Column name cannot contain spaces.");
        }

        /// <summary>
        /// Unknown names are ignored. Each row loses the cell at the column's index, and the name
        /// and type are removed at the same index, which keeps everything aligned.
        /// </summary>
        public void DeleteColumn(string columnName)
        {
            int index = this._ColumnNames.IndexOf(columnName);
            if (index != -1)
            {
                foreach (var row in this.Rows)
                    row.Cells.RemoveAt(index);
                this._ColumnNames.RemoveAt(index);
                this._TemplateFieldDataTypes.RemoveAt(index);
            }
        }

        /// <summary>
        /// Adds a row iwth specified cell values
        /// </summary>
        /// <remarks>
        /// Number of values provided must match number of columns of the table value.
        /// </remarks>
        public void AddRow(string rowId, List<string> values)
        {
            if (string.IsNullOrEmpty(rowId))
                rowId = Guid.NewGuid().ToString();

            // Values are matched to columns by position, so they must be in ColumnNames order. An
            // empty rowId gets a new GUID.
            if (this.ColumnNames.Length != values.Count())
                throw new ApplicationException("The number of values provided does not match with number of columns.");

            var newRow = new TableRow(rowId, values);
            this.Rows.Add(newRow);
        }

        /// <summary>
        /// Adds a brand new row with empty values
        /// </summary>
        public void AddEmptyRow()
        {
            var newRow = new TableRow(this._ColumnNames.Count);
            this.Rows.Add(newRow);
        }

        /// <summary>
        /// If rowIndex is at or past the end, exactly one empty row is appended first. With 2 rows,
        /// rowIndex 2 adds a third row and sets it, while rowIndex 5 adds one row and then the
        /// indexer throws.
        /// </summary>
        public void Update(int columnIndex, int rowIndex, string value)
        {
            if (rowIndex >= this.Rows.Count)
                this.AddEmptyRow();
            this.Rows[rowIndex].UpdateValue(columnIndex, value);
        }

        /// <summary>
        /// Indexes at or past the end are ignored; a negative index throws.
        /// </summary>
        public void DeleteRow(int rowIndex)
        {
            if (rowIndex < this.Rows.Count)
                this.Rows.RemoveAt(rowIndex);
        }

        public void Update(int rowIndex, string columnName, string value)
        {
            int columnIndex = this._ColumnNames.IndexOf(columnName);
            if (columnIndex == -1)
                throw new ApplicationException("Cannot find column " + columnName);
            this.Update(columnIndex, rowIndex, value);
        }

        /// <summary>
        /// Tables are equal if they have same name
        /// </summary>
        public bool Equals(TableValue other)
        {
            // Only the name matters; columns and rows are ignored. other must not be null.
            return other.XPath == this.XPath;
        }

        public override int GetHashCode()
        {
            return this.XPath.GetHashCode();
        }

        /// <summary>
        /// Copies this table
        /// </summary>        
        public TableValue Copy()
        {
            // Need to update Id since group name might have changed
            var tableName = this.Name;
            // Column names and types go into new lists, and each row is copied through
            // TableRow.Copy. The copy shares no lists with the source and gets new row Ids and a
            // new table Id.
            var newTbl = new TableValue(tableName, new List<string>(this._ColumnNames), new List<string>(this._TemplateFieldDataTypes));
            foreach (var row in this.Rows)
            {
                // Copy each row
                newTbl.Rows.Add(row.Copy());
            }
            return newTbl;
        }

        public static string CreateXPath(string tablename)
        {
            return "/" + "ns0:" + "LeapTemplateData" + "[1]" + "/" + "ns0:" + tablename;
        }

        public static string CreateColumnXPath(string tablename, string columnName)
        {
            // Points at a column's attribute on the first item: "clients" and "name" give
            // "/ns0:LeapTemplateData[1]/ns0:clients[1]/ns0:item[1]/@name".
            return "/" + "ns0:" + "LeapTemplateData" + "[1]" + "/" + "ns0:" + tablename + "[1]" + "/" + "ns0:" + "item[1]" + "/" + "@" + columnName;
        }


        public int CompareTo(TableValue other)
        {
            return this.Name.CompareTo(other.Name);
        }

    }
}
