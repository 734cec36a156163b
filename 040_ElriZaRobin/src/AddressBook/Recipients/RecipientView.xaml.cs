/*
 * Focusing the To, Cc or Bcc box records that type on the view model, which uses it to decide
 * where double-clicked contacts go.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.AddressBook.Recipients
{
    /// <summary>
    /// Interaction logic for RecipientView.xaml
    /// </summary>
    public partial class RecipientView : UserControl
    {
        #region Constructors
        public RecipientView()
        {
            InitializeComponent();
        }
        #endregion Constructors

        /// <summary>
        /// Assumes DataContext is a RecipientViewModel; with any other object the cast yields null
        /// and the assignment throws.
        /// </summary>
        private void txtTo_GotFocus(object sender, RoutedEventArgs e)
        {
            (DataContext as RecipientViewModel).CurrentFocus = Services.Contracts.Models.ContactType.To;
        }

        private void txtCc_GotFocus(object sender, RoutedEventArgs e)
        {
            (DataContext as RecipientViewModel).CurrentFocus = Services.Contracts.Models.ContactType.Cc;
        }

        private void txtBcc_GotFocus(object sender, RoutedEventArgs e)
        {
            (DataContext as RecipientViewModel).CurrentFocus = Services.Contracts.Models.ContactType.Bcc;
        }

        /// <summary>
        /// Moving focus fires txtTo_GotFocus, so clicking the button also makes To the double-click
        /// target.
        /// </summary>
        private void BtnTo_Click(object sender, RoutedEventArgs e)
        {
            this.txtTo.Focus();
        }

        private void BtnCc_Click(object sender, RoutedEventArgs e)
        {
            this.txtCc.Focus();
        }

        private void BtnBcc_Click(object sender, RoutedEventArgs e)
        {
            this.txtBcc.Focus();
        }
    }
}
