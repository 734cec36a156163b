using System.Linq;
using System.Windows.Controls;

namespace ElriZa.Robin.AddressBook.ContactList
{
    /// <summary>
    /// Interaction logic for ContactListView.xaml
    /// </summary>
    public partial class ContactListView: UserControl
    {
        private ContactListViewModel viewModel;

        public ContactListView()
        {
            InitializeComponent();
            // DataContext is read straight after InitializeComponent; if it is assigned later,
            // this field stays null.
            viewModel = DataContext as ContactListViewModel;
        }

        private void DataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SelectedItems must hold only PelvaVikContact rows, or Cast throws.
            viewModel.SelectedContacts = dgContacts.SelectedItems.Cast<Services.Contracts.Models.PelvaVikContact>().ToList();
        }
    }
}
