/*
 * State for assigning documents or emails to a matter. It holds the staff id and token, source
 * application, selected emails or document name, and search, filter and sort settings. It also
 * holds billing and autotime flags, default folders by key, and the chosen matter.
 */
using ElriZa.Services.Contracts.Model;
using Microsoft.Office.Interop.Outlook;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows;

namespace ElriZa.Robin.AssignToMatter
{
	public interface IContext
	{
		string StaffId { get; set; }
		SourceApp Mode { get; set; }
		string AuthToken { get; set; }
		string DocumentName { get; set; }
		IList<MailItem> SelectedEmails { get; set; }
		string SuggestedMatterSearch { get; set; }
		Bitmap WindowIcon { get; set; }
		string SelectedMatterFilter { get; set; }
		ListSortDirection? SortDirection { get; set; }
		string SortMemberPath { get; set; }
		Window MainWindow { get; set; }
		string WindowTitle { get; set; }
		bool IsBillable { get; set; }
		bool IsAutotimeEnabled { get; set; }
		Dictionary<string, string> DefaultFolders { get; set; }
		bool? IsShortName { get; set; }
		MatterInfo SelectedMatter { get; set; }
	}

	/// <summary>
	/// The application the assignment was started from.
	/// </summary>
	public enum SourceApp
    {
        Word,
        Excel,
        Outlook,
        Others
    }
}
