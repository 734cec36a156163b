using System.Windows.Controls;

namespace ElriZa.Robin.AddressBook.Footer
{
    /// <summary>
    /// Interaction logic for FooterView.xaml
    /// </summary>
    public partial class FooterView : UserControl
    {
        public FooterView()
        {
            InitializeComponent();
        }
    }
}
