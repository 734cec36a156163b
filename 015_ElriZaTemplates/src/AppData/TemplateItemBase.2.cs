/*
 * Lists the kinds of template item and defines the properties shared by template items;
 * DisplayName and XPath are virtual getters that SingleValue and TableValue override with paths
 * built from their names.
 */
using System.ComponentModel;

namespace ElriZa.Templates.AppData
{
    public enum TemplateItemType
    {
        Setting,
        SingleValue,
        TableValue,
        Column,
        GroupedSingleValues,
        Enote,
        EnoteTable,
        EnoteTableColumn,
        ActiveEnoteTable
    }

    public abstract class TemplateItemBase
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string GroupName { get; set; }
        public string Value { get; set; }
        public string DataType { get; set; }

        [Browsable(false)]
        public virtual string DisplayName { get; }
        [Browsable(false)]
        public virtual string XPath { get; }

        public string PropertyName { get; set; }
        public string PropertyValue { get; set; }


    }
}
