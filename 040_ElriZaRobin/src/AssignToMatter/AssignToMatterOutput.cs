/*
 * Holds what the assign-to-matter flow returns: the chosen matter, folder and file number, the
 * document name, excluded attachments per email, and the list's filter, sort, billing and naming
 * state.
 */
using System.Collections.Generic;
using System.ComponentModel;

namespace ElriZa.Robin.AssignToMatter
{
    public class AssignToMatterOutput
    {
        public string MatterId { get; set; }
        public string FolderId { get; set; }
        public string MatterFileNumber { get; set; }
        public string DocumentName { get; set; }
        public Dictionary<string, List<int>> ExcludedEmailAttachments { get; set; }
        private string _selectedFilter;
        /// <summary>
        /// Never reads back as null: an unset or null value comes back as an empty string, so
        /// callers can compare or store it without a null check. SortMemberPath below follows the
        /// same rule.
        /// </summary>
        public string SelectedFilter
        {
            get => _selectedFilter ?? string.Empty; set => _selectedFilter = value;
        }
        public ListSortDirection? SortDirection { get; set; }

        private string _sortMemberPath;
        public string SortMemberPath
        {
            get => _sortMemberPath ?? string.Empty;
            set => _sortMemberPath = value;
        }

        public bool IsBillable { get; set; }
        public bool IsRenamed { get; set; }
        public bool? IsShortName { get; set; } = true;
    }
}
