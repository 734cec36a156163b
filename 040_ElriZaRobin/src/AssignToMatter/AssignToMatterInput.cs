/*
 * Carries what a caller supplies to open the assign-to-matter window: staff id and token, mode,
 * document name, selected Outlook mail items, search and filter text, sort state, billing, naming
 * and autotime flags, and default folders. The window copies it onto its context with AutoMapper.
 */
using System.Collections.Generic;
using System.ComponentModel;
using ElriZa.Services;
using ElriZa.Robin.PrismCommon;
using Microsoft.Office.Interop.Outlook;

namespace ElriZa.Robin.AssignToMatter
{
    public class AssignToMatterInput : WindowInputBase
    {
        public string StaffId { get; set; }
        public SourceApp Mode { get; set; }
        public string AuthToken { get; set; }
        public string DocumentName { get; set; }
        public IList<MailItem> SelectedEmails { get; set; }
        public string SuggestedMatterSearch { get; set; }
        public string SelectedMatterFilter { get; set; }
        public ListSortDirection SortDirection { get; set; }
        public string SortMemberPath { get; set; }
        public bool IsBillable { get; set; }
        public bool? IsShortName { get; set; } = true;
        public bool IsAutotimeEnabled { get; set; }
        public Dictionary<string, string> DefaultFolders { get; set; }

    }
}
