/*
 * Merges a freshly parsed template into an existing one, changing and returning the old instance.
 * For single values, groups, tables and eNotes, items found in both keep the old object and its
 * values. Items only in the new template are added after them, and items missing from it are
 * dropped.
 */
using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Enotes;

namespace ElriZa.Templates.AppData
{
    public class TemplateDataMergeService : ITemplateDataMergeService
    {
        /// <summary>
        /// Only these four members are replaced; anything else on oldTemplate, such as settings,
        /// stays as it was. Single values match on XPath and DataType, so a field whose type
        /// changed counts as removed and re-added.
        /// </summary>
        public LeapTemplate Merge(LeapTemplate oldTemplate, LeapTemplate newTemplate)
        {
            var singleValueComparer = new ListComparer<SingleValue>();
            oldTemplate.SingleValues = singleValueComparer.MergeList(oldTemplate.SingleValues, newTemplate.SingleValues);
            oldTemplate.GroupedSingleValues = this.MergeGroups(oldTemplate.GroupedSingleValues, newTemplate.GroupedSingleValues);
            oldTemplate.Tables = this.MergeTables(oldTemplate.Tables, newTemplate.Tables);
            oldTemplate.ENotesList = this.MergeEnotes(oldTemplate.ENotesList, newTemplate.ENotesList);
            return oldTemplate;
        }

        /// <summary>
        /// Plain eNotes match by Name. Matter eNote lists are not touched. Retained eNote tables
        /// are paired with the new table of the same name so their cells can be changed.
        /// </summary>
        private ENotesCollection MergeEnotes(ENotesCollection oldEnotesList, ENotesCollection newEnotesList)
        {
            var enoteComparer = new ListComparer<ENote>();
            oldEnotesList.ENotes = enoteComparer.MergeList(oldEnotesList.ENotes, newEnotesList.ENotes);

            var enoteTableComparer = new ListComparer<EnoteTable>();
            var addedTables = enoteTableComparer.GetAdded(oldEnotesList.ENoteTables, newEnotesList.ENoteTables);
            var retainedTables = enoteTableComparer.GetRetained(oldEnotesList.ENoteTables, newEnotesList.ENoteTables);

            var enoteCellComparer = new ListComparer<EnoteCell>();
            foreach(EnoteTable oldTable in retainedTables)
            {
                var newTable = newEnotesList.ENoteTables.First(a => a.Name == oldTable.Name);

                // Cell changes are worked out from the first row only and then applied to every
                // row, so a table is left as it is when either side has no rows.
                if (!oldTable.Rows.Values.Any() || !newTable.Rows.Values.Any())
                {
                    continue;
                }
                var oldCells = oldTable.Rows.Values.First().Cells;
                var newCells = newTable.Rows.Values.First().Cells;

                var addedCells = enoteCellComparer.GetAdded(oldCells, newCells);
                var deletedCells = enoteCellComparer.GetDeleted(oldCells, newCells);
                // Deleted cells are removed before added cells are appended, so new cells always
                // sit at the end of each row.
                foreach (var row in oldTable.Rows.Values)
                {
                    row.DeleteCells(deletedCells.ToArray());
                    row.Cells.AddRange(addedCells);
                }
            }

            oldEnotesList.ENoteTables = retainedTables.Concat(addedTables).ToList();
            return oldEnotesList;
        }

        /// <summary>
        /// Groups match by XPath, which comes from the group name. A retained group keeps its old
        /// field objects and values, gains new fields and loses fields the new group lacks.
        /// </summary>
        private List<GroupedSingleValues> MergeGroups(List<GroupedSingleValues> oldGroups, List<GroupedSingleValues> newGroups)
        {
            var groupComparer = new ListComparer<GroupedSingleValues>();

            var addGroups = groupComparer.GetAdded(oldGroups, newGroups);
            var retainedGroups = groupComparer.GetRetained(oldGroups, newGroups);

            var groupSingleValueComparer = new ListComparer<SingleValue>();
            foreach(GroupedSingleValues grp in retainedGroups)
            {
                var newGroup = newGroups.First(a => a.Name == grp.Name);
                grp.Fields = groupSingleValueComparer.MergeList(grp.Fields, newGroup.Fields);
            }

            return retainedGroups.Concat(addGroups).ToList();
        }

        /// <summary>
        /// Retained tables are paired with the new table of the same name. Their columns are
        /// compared by name only, so a column whose type changed keeps its old type. Deleted
        /// columns are removed first, then each added column takes its type from the new table.
        /// </summary>
        private List<TableValue> MergeTables(List<TableValue> oldTables, List<TableValue> newTables)
        {
            var tableComparer = new ListComparer<TableValue>();
            var addedTables = tableComparer.GetAdded(oldTables, newTables);
            var retainedTables = tableComparer.GetRetained(oldTables, newTables);

            var stringComparer = new ListComparer<string>();
            foreach (TableValue tbl in retainedTables)
            {
                var newTable = newTables.First(a => a.Name == tbl.Name);

                var oldColumns = tbl.ColumnNames;
                var newColumns = newTable.ColumnNames;
                var addedColumns = stringComparer.GetAdded(oldColumns, newColumns);
                var deletedColumns = stringComparer.GetDeleted(oldColumns, newColumns);
                foreach (var deletedColumn in deletedColumns)
                {
                    tbl.DeleteColumn(deletedColumn);
                }
                foreach (var addColumn in addedColumns)
                {
                    var columnType = newTable.GetColumnDataType(addColumn);
                    tbl.AddColumn(addColumn, columnType);
                    // Only existing rows get values for the new column, copied from the new
                    // table's row at the same position; no new rows are added.
                    for(int i = 0; i < tbl.Rows.Count; i++)
                    {
                        var addValue = newTable.GetCellValue(addColumn, i);
                        tbl.Update(i, addColumn, addValue);
                    }
                }
            }

            return retainedTables.Concat(addedTables).ToList();
        }
    }
}
