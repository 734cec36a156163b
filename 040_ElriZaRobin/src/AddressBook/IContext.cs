/*
 * Shared address book state: the matter whose contacts load, the starting list type, window title,
 * icon and owner, and the To, CC and BCC strings.
 */
using Microsoft.Office.Interop.Outlook;
using System.Drawing;
using System.Windows;
using ElriZa.Robin.AddressBook;

namespace ElriZa.Robin.AddressBook
{
    public enum ContactListType
    {
        /// <summary>
        /// Matter loads the matter's email contacts; Firm loads the firm-wide list.
        /// </summary>
        [System.ComponentModel.Description("Matter Contacts")]
        Matter,
        [System.ComponentModel.Description("Firm Contacts")]
        Firm
    }
    public interface IContext
    {
        string MatterId { get; set; }
        string WindowTitle { get; set; }
        ContactListType ListType { get; set; }
        Bitmap WindowIcon { get; set; }
        Window MainWindow { get; set; }
        string To { get; set; }
        string BCC { get; set; }
        string CC { get; set; }
    }
}
