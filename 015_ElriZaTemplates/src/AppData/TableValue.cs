/*
 * Models one repeating table of template data as column names, a parallel list of column data
 * types and rows of string cells. Column operations keep the three aligned by index: adding or
 * deleting a column changes the names, the types and every row's cells at the same position. A
 * table's identity, hash and XPath come from its name alone, and tables sort by name.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace ElriZa.Templates.AppData
{
    public class TableValue: TemplateItemBase, System.IEquatable<TableValue>, System.IComparable<TableValue>
    {        
        /// <summary>
        /// Example: table "contacts" gives "TemplateData/contacts/item[1]".
        /// </summary>
        public override string DisplayName
        {
            get
            {
                return $"TemplateData/{Name}/item[1]";
            }
        }

        public override string XPath
        { 
            get 
            { 
                return CreateXPath(Name); 
            } 
        }

        public List<TableRow> Rows { get; set; }

        public List<string> ColumnNames { get; set; }

        public List<string> DataTypes { get; set; }
             
        public TableValue() 
        {
            Id = System.Guid.NewGuid().ToString();
            Rows = new List<TableRow>();
            ColumnNames = new List<string>();
            DataTypes = new List<string>();
            DataType = "Array";
        }

        /// <summary>
        /// Both lists are copied, so later changes to the caller's lists do not reach the table.
        /// Without types each column gets "String": two columns give ["String", "String"]. Given
        /// types are not checked against the column count.
        /// </summary>
        public TableValue(string tableName, List<string> columnNames, List<string> templateFieldDataTypes = null)
        {
            Id = System.Guid.NewGuid().ToString();
            Name = tableName;
            Rows = new List<TableRow>();
            DataType = "Array";

            ColumnNames = new List<string>(columnNames);
            if (templateFieldDataTypes == null)
            {
                DataTypes = new List<string>();
                for (var i = 0; i < ColumnNames.Count; i++)
                {
                    DataTypes.Add("String");
                }
            }
            else
            {
                DataTypes = new List<string>(templateFieldDataTypes);
            }
        }

        /// <summary>
        /// Each existing row gets an empty cell appended so its cell count keeps matching the
        /// column count; validation throws before anything changes.
        /// </summary>
        public void AddColumn(string columnName, string dataType = "String")
        {
            ValidateColumnName(columnName);

            ColumnNames.Add(columnName);
            DataTypes.Add(dataType);
            foreach(var row in Rows)
            {
                row.Cells.Add(string.Empty);
            }           
        }

        /// <summary>
        /// An unknown column gives index -1, and DataTypes[-1] throws ArgumentOutOfRangeException.
        /// </summary>
        public string GetColumnDataType(string columnName)
        { 
            var colIndex = ColumnNames.IndexOf(columnName);
            return DataTypes[colIndex];
        }

        /// <summary>
        /// Returns empty for an unknown column or a row index past the end.
        /// </summary>
        public string GetCellValue(string columnName, int rowIndex)
        {
            var colIndex = ColumnNames.IndexOf(columnName);
            if(colIndex != -1 && Rows.Count > rowIndex)
            {
                return Rows[rowIndex].Cells[colIndex];
            }
            else
            {
                return string.Empty;
            }
        }
        /// <summary>
        /// The duplicate check is case-sensitive, and only a plain space is rejected; both failures
        /// throw ApplicationException.
        /// </summary>
        public void ValidateColumnName(string columnName)
        {
            if(ColumnNames.Contains(columnName))
            {
                throw new System.ApplicationException("Column name already exists." );
            }
            if(columnName.Contains(" "))
            {
                throw new System.ApplicationException("Column name cannot contain spaces.");
            }
               
        }

        /// <summary>
        /// The same index is removed from every row, the names and the types; an unknown column
        /// name does nothing.
        /// </summary>
        public void DeleteColumn(string columnName)
        {
            var colIndex = ColumnNames.IndexOf(columnName);
            if(colIndex != -1)
            {
                foreach (var row in Rows)
                {
                    row.Cells.RemoveAt(colIndex);
                }

                ColumnNames.RemoveAt(colIndex);
                DataTypes.RemoveAt(colIndex);
            }
        }

        /// <summary>
        /// A null or empty id is replaced by a new GUID; a value count different from the column
        /// count throws before the row is added.
        /// </summary>
        public void AddRow(string rowId, List<string> values)
        {
            if(string.IsNullOrEmpty(rowId))
            {
                rowId = System.Guid.NewGuid().ToString();
            }

            if (ColumnNames.Count != values.Count)
            {
                throw new System.ApplicationException($"The number of values provided does not match with number of columns.");
            }

            var row = new TableRow(rowId, values);            
            Rows.Add(row);
        }

        public void AddEmptyRow()
        {           
            var row = new TableRow(ColumnNames.Count);
            Rows.Add(row);
        }

        /// <summary>
        /// Indexes at or past the row or column count are silently ignored.
        /// </summary>
        public void Update(int columnIndex, int rowIndex, string value)
        {            
            if(rowIndex < Rows.Count && columnIndex < ColumnNames.Count )
            {
                Rows[rowIndex].UpdateValue(columnIndex, value);
            }
        }

        /// <summary>
        /// Throws for an unknown column name; an out-of-range row is still ignored by the index
        /// overload.
        /// </summary>
        public void Update(int rowIndex, string columnName, string value)
        {
            var columnIndex = ColumnNames.IndexOf(columnName);
            if(columnIndex == -1)
            {
                throw new System.ApplicationException($"Cannot find column {columnName}");
            }

            Update(columnIndex, rowIndex, value);
        }

        /// <summary>
        /// Since XPath is built from Name, two tables with the same name are equal whatever their
        /// columns or rows; TemplateParser relies on this to replace same-named tables.
        /// </summary>
        public bool Equals(TableValue other)
        {
            return other.XPath == XPath;
        }

        public override int GetHashCode()
        {
            return XPath.GetHashCode();
        }

        /// <summary>
        /// Names, types and each row are copied, but the copy's Id is a fresh GUID from the
        /// constructor, not this table's Id.
        /// </summary>
        public TableValue Copy()
        {
            var copy = new TableValue(
                Name, 
                new List<string>(ColumnNames),
                new List<string>(DataTypes)
             );

            // copy rows
            foreach(var row in Rows)
            {
                copy.Rows.Add(row.Copy());
            }

            return copy;
        }
        
        /// <summary>
        /// Example: "contacts" gives "/ns0:LeapTemplateData[1]/ns0:contacts".
        /// </summary>
        public static string CreateXPath(string tablename)
        {
            return $"/ns0:LeapTemplateData[1]/ns0:{tablename}";
        }
        public static string CreateColumnXPath(string tablename, string columnName)
        {
            return $"/ns0:LeapTemplateData[1]/ns0:{tablename}[1]/ns0:item[1]/@{columnName}";
        }

        /// <summary>
        /// string.CompareTo is a culture-sensitive comparison of the two names.
        /// </summary>
        public int CompareTo(TableValue other)
        {
            return Name.CompareTo(other.Name);
        }
    }
}
