/*
 * A search box control that exposes its text, a placeholder and an enabled flag as dependency
 * properties. Focus is forwarded to the inner text box. The clear button empties the text and
 * turns the enabled flag back on.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common.SearchTextBox
{
    /// <summary>
    /// Interaction logic for SearchTextBoxUserControl.xaml
    /// </summary>
    public partial class SearchTextBoxUserControl : UserControl
    {
        public static readonly DependencyProperty SearchTextProperty =
            DependencyProperty.Register("SearchText", typeof(string), typeof(SearchTextBoxUserControl));

        public static readonly DependencyProperty PlaceholderTextProperty =
            DependencyProperty.Register("PlaceholderText", typeof(string), typeof(SearchTextBoxUserControl));

        /// <summary>
        /// Defaults to true, unlike the two string properties, which start as null.
        /// </summary>
        public static readonly DependencyProperty SearchTextIsEnabledProperty =
            DependencyProperty.Register("SearchTextIsEnabled", typeof(bool), typeof(SearchTextBoxUserControl), new PropertyMetadata(true));

        public SearchTextBoxUserControl()
        {
            this.InitializeComponent();
        }

        public string SearchText
        {
            get { return (string)GetValue(SearchTextProperty); }
            set { SetValue(SearchTextProperty, value); }
        }

        public string PlaceholderText
        {
            get { return (string)GetValue(PlaceholderTextProperty); }
            set { SetValue(PlaceholderTextProperty, value); }
        }

        public bool SearchTextIsEnabled
        {
            get { return (bool)GetValue(SearchTextIsEnabledProperty); }
            set { SetValue(SearchTextIsEnabledProperty, value); }
        }

        /// <summary>
        /// Hides the inherited UIElement.Focus, which returns bool. Callers that hold the control
        /// as a UIElement still reach the base method instead of this one.
        /// </summary>
        public void Focus()
        {
            this.searchTextBox.Focus();
        }

        /// <summary>
        /// The text is set on the inner text box, not on SearchText itself.
        /// </summary>
        private void clearSearch_Click(object sender, RoutedEventArgs e)
        {
            this.searchTextBox.Text = string.Empty;
            // Clearing always leaves the search box enabled again, whatever disabled it before.
            this.SearchTextIsEnabled = true;
        }

        private void searchButton_Click(object sender, RoutedEventArgs e)
        {

        }
    }
}
