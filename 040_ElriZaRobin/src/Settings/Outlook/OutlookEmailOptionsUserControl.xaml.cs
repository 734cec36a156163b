/*
 * Code-behind for the Outlook email options panel: checking the move-assigned-emails box disables
 * the close-assigned-emails box and forces it to checked.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Settings.Outlook
{
    public partial class OutlookEmailOptionsUserControl : UserControl
    {
        public OutlookEmailOptionsUserControl()
        {
            InitializeComponent();
        }

        private void chkMoveAssignedEmails_Checked(object sender, RoutedEventArgs e)
        {
            var senderComponent = sender as CheckBox;
            // Inside the Checked handler IsChecked is true, so this line always disables the other
            // box.
            chkCloseAssignedEmails.IsEnabled = !senderComponent.IsChecked.Value;
            if (chkCloseAssignedEmails.IsChecked.Value == false)
            {
                chkCloseAssignedEmails.IsChecked = true;
            }
        }
    }
}
