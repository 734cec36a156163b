using System.Drawing;
using System.Windows;

namespace ElriZa.Robin.AddressBook
{
    /// <summary>
    /// Shared state for the address book views; the module registers it as a singleton.
    /// </summary>
    public class Context : IContext
    {
        public string MatterId { get; set; }
        public string WindowTitle { get; set; }
        public ContactListType ListType { get; set; }
        public Bitmap WindowIcon { get; set; }
        public Window MainWindow { get; set; }
        public string To { get; set; }
        public string BCC { get; set; }
        public string CC { get; set; }
    }
}
