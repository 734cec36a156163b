/*
 * A tree node for template data: each item has a name, a kind (Type), a payload in Value, and
 * links to its Parent and Children. The read-only flags turn Type and DataType into insert
 * choices. Items sort by Name.
 */
using System;
using System.Collections.Generic;
using ElriZa.Templates.AppData;

namespace ElriZa.Robin.TemplateData.Models
{
    public class TemplateItem : IComparable<TemplateItem>
    {
        public List<TemplateItem> Children { get; set; } = new List<TemplateItem>();

        public string Name { get; set; }

        public TemplateItemType Type { get; set; }

        public bool Visible { get; set; } = true;

        public object Value { get; set; }

        public TemplateItem Parent { get; set; }

        public string DataType { get; set; }

        public bool IsExpanded { get; set; }

        public bool IsHighlighted { get; set; }

        public ENote ENote { get; set; }

        public bool IsMatterField { get; set; }

        public bool InsertAsRepeatingField => Type == TemplateItemType.TableColumn;

        /// <summary>
        /// True only for table columns whose DataType is exactly "Boolean". A Boolean SingleValue
        /// does not qualify.
        /// </summary>
        public bool InsertAsRepeatingCheckbox => !string.IsNullOrEmpty(DataType) && DataType == "Boolean" && Type == TemplateItemType.TableColumn;

        public bool InsertAsEnote => Type == TemplateItemType.ENote || Type == TemplateItemType.ENoteTable;

        public bool InsertActiveENotes => Type == TemplateItemType.ActiveEnote;

        public bool ShowContextMenu => Type != TemplateItemType.Table && Type != TemplateItemType.ENoteIndex && Type != TemplateItemType.ENoteText;

        /// <summary>
        /// Orders by Name using string.CompareTo, which compares with the current culture's rules.
        /// </summary>
        public int CompareTo(TemplateItem other)
        {
            return Name.CompareTo(other.Name);
        }
    }
}
