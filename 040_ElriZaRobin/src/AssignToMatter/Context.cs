/*
 * A plain settable holder for the state one assign-to-matter window starts from, filled by mapping
 * the window's input. View models read it for their initial title, icon, filter, sort and folder
 * settings.
 */
namespace ElriZa.Robin.AssignToMatter
{
    using ElriZa.Services.Contracts.Model;
    using Microsoft.Office.Interop.Outlook;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows;

    public class Context : IContext
    {
        public string StaffId { get; set; }
        public SourceApp Mode { get; set; }
        public string AuthToken { get; set; }
        public string DocumentName { get; set; }
        public IList<MailItem> SelectedEmails { get; set; }
        public string SuggestedMatterSearch { get; set; }
        public Bitmap WindowIcon { get; set; }
        public string WindowTitle { get; set; }
        public string SelectedMatterFilter { get; set; }
        /// <summary>
        /// Null means no saved direction; the window view model then uses Ascending.
        /// </summary>
        public ListSortDirection? SortDirection { get; set; }
        public string SortMemberPath { get; set; }
        public Window MainWindow { get; set; }
        public bool IsBillable { get; set; }
        public bool IsAutotimeEnabled { get; set; }
        /// <summary>
        /// Maps a matter id to its default folder id; selecting a matter copies that folder id into
        /// the window's output.
        /// </summary>
        public Dictionary<string, string> DefaultFolders { get; set; }
        public bool? IsShortName { get; set; }
        public MatterInfo SelectedMatter { get; set; }

    }
}
