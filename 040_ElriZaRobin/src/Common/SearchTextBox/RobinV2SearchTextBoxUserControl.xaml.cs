/*
 * A search box wrapper that exposes its text as the SearchText dependency property. Focus hides
 * the inherited Focus and moves focus to the inner text box. The clear button empties that text
 * box.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common.SearchTextBox
{
    /// <summary>
    /// Interaction logic for RobinV2SearchTextBoxUserControl.xaml
    /// </summary>
    public partial class RobinV2SearchTextBoxUserControl : UserControl
    {
        /// <summary>
        /// The field is named differently but registers as "SearchText", matching the wrapper. No
        /// default is given, so the value starts as null.
        /// </summary>
        public static readonly DependencyProperty NewSearchTextProperty =
            DependencyProperty.Register("SearchText", typeof(string), typeof(RobinV2SearchTextBoxUserControl));

        public RobinV2SearchTextBoxUserControl()
        {
            this.InitializeComponent();
        }

        public string SearchText
        {
            get { return (string)GetValue(NewSearchTextProperty); }
            set { SetValue(NewSearchTextProperty, value); }
        }

        public void Focus()
        {
            this.searchTextBox.Focus();
        }

        private void clearSearch_Click(object sender, RoutedEventArgs e)
        {
            this.searchTextBox.Text = string.Empty;
        }
    }
}
