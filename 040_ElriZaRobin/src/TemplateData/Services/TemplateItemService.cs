/*
 * Builds trees of TemplateItem nodes from a template. The first conversion turns the setting
 * fields, tables, grouped values and single values into top-level nodes with children, then sorts
 * the list with TemplateItem's default ordering. The second does the same for enote tables and
 * single enotes, marking matter items, and afterwards puts any active enotes table at the very
 * front. Both share CreateTableValueTemplateItem, which turns a table's column names into sorted
 * child nodes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Enotes;
using ElriZa.Robin.TemplateData.Models;
using ElriZa.Templates.AppData;

namespace ElriZa.Robin.TemplateData.Services
{
    public class TemplateItemService : ITemplateItemService
    {
        public List<TemplateItem> ConvertTemplateFieldsToTemplateItems(LeapTemplate templateData)
        {
            var templateItems = new List<TemplateItem>();

            // A setting node is only added when it has fields. Its children are ordered by name
            // with OrderBy, not by the default comparer.
            if (templateData.Setting.Fields.Count > 0)
            {
                var templateText = new TemplateItem { Name = templateData.Setting.Name, Type = TemplateItemType.TemplateFieldText, Value = templateData.Setting };
                foreach (var field in templateData.Setting.Fields.OrderBy(a => a.Name))
                {
                    var mainField = new TemplateItem { Name = field.Name, Type = TemplateItemType.SingleValueField, Value = field, Parent = templateText };
                    templateText.Children.Add(mainField);
                }

                templateItems.Add(templateText);
            }

            foreach (var table in templateData.Tables)
            {
                var tableTemplateItem = CreateTableValueTemplateItem(table);
                templateItems.Add(tableTemplateItem);
            }

            foreach (var groupedValue in templateData.GroupedSingleValues)
            {
                // This is an exact, case-sensitive name check: the group named "caMatter" is left
                // out entirely.
                if (groupedValue.Name != "caMatter")
                {
                    var templateGroupedField = new TemplateItem { Name = groupedValue.Name, Type = TemplateItemType.GroupedValue, Value = groupedValue };
                    foreach (var field in groupedValue.Fields)
                    {
                        var groupedField = new TemplateItem
                        {
                            Name = field.Name,
                            Type = TemplateItemType.SingleValueField,
                            Value = field,
                            Parent = templateGroupedField,
                            DataType = field.DataType
                        };
                        templateGroupedField.Children.Add(groupedField);
                    }

                    // List.Sort uses TemplateItem's default comparer, so TemplateItem must be
                    // comparable or this throws.
                    templateGroupedField.Children.Sort();
                    templateItems.Add(templateGroupedField);
                }
            }

            foreach (var singleValue in templateData.SingleValues)
            {
                var fieldItem = new TemplateItem { Name = singleValue.Name, Type = TemplateItemType.SingleValueField, Value = singleValue, DataType = singleValue.DataType };
                templateItems.Add(fieldItem);
            }

            // Sorting after all the adds means top-level order comes from the comparer, not from
            // the order of the loops above.
            templateItems.Sort();

            return templateItems;
        }

        private TemplateItem CreateTableValueTemplateItem(TableValue table)
        {
            // The table named "activeENotes" gets the display name "Explanatory Notes", while
            // Value still holds the table.
            var tableTemplateItem = new TemplateItem
            {
                Name = table.Name == "activeENotes" ? "Explanatory Notes" : table.Name,
                Type = TemplateItemType.Table,
                Value = table
            };

            // ColumnNames and DataTypes are paired by index, so DataTypes needs an entry for every
            // column name or the indexing fails.
            for (var i = 0; i < table.ColumnNames.Count; i++)
            {
                var name = table.ColumnNames[i];

                var columnItem = new TemplateItem { Name = name, Type = TemplateItemType.TableColumn, Value = name, Parent = tableTemplateItem, DataType = table.DataTypes[i] };
                tableTemplateItem.Children.Add(columnItem);
            }

            tableTemplateItem.Children.Sort();
            return tableTemplateItem;
        }

        public List<TemplateItem> ConvertEnotesToTemplateItems(LeapTemplate templateData)
        {
            var templateItems = new List<TemplateItem>();

            // Standard tables come first, then matter tables, though the sort below sets the final
            // order.
            var allEnoteTables = templateData.ENotesList.ENoteTables.Concat(templateData.ENotesList.MatterENoteTables);
            foreach (EnoteTable enoteTable in allEnoteTables)
            {
                var enoteTableItem = new TemplateItem { Name = enoteTable.Name, Type = TemplateItemType.EnoteTable, Value = enoteTable, IsMatterField = enoteTable.IsMatterField };
                // Columns come from the cells of the first row; First throws
                // InvalidOperationException if the table has no rows.
                var headerRow = enoteTable.Rows.Values.First();
                foreach (EnoteCell enoteCell in headerRow.Cells)
                {
                    // Each column inherits the matter flag of its table.
                    var enoteColumn = new TemplateItem
                    {
                        Name = enoteCell.Name,
                        Type = TemplateItemType.EnoteColumn,
                        Value = enoteCell,
                        Parent = enoteTableItem,
                        IsMatterField = enoteTableItem.IsMatterField
                    };

                    enoteTableItem.Children.Add(enoteColumn);
                }

                templateItems.Add(enoteTableItem);
            }

            var allSingleEnotes = templateData.ENotesList.ENotes.Concat(templateData.ENotesList.MatterENotes);
            foreach (ENote enote in allSingleEnotes)
            {
                var tempEnote = new TemplateItem { Name = enote.Name, Type = TemplateItemType.SingleEnote, Value = enote, IsMatterField = enote.IsMatterField };
                templateItems.Add(tempEnote);
            }

            // The list is sorted before the active enotes are inserted, so that table stays at
            // index 0 whatever the comparer does.
            templateItems.Sort();

            if (templateData.ActiveEnotes != null)
            {
                var tableTemplateItem = CreateTableValueTemplateItem(templateData.ActiveEnotes);
                // Replaces the Table type the helper set; the node keeps the helper's name mapping
                // and sorted columns.
                tableTemplateItem.Type = TemplateItemType.ActiveEnotes;
                templateItems.Insert(0, tableTemplateItem);
            }

            return templateItems;
        }
    }
}
