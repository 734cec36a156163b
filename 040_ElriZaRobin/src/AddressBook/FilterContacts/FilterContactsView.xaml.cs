using System.Windows.Controls;

namespace ElriZa.Robin.AddressBook.FilterContacts
{
    /// <summary>
    /// Interaction logic for FilterContactsView.xaml
    /// </summary>
    public partial class FilterContactsView : UserControl
    {
        public FilterContactsView()
        {
            InitializeComponent();
        }
    }
}
