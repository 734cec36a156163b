/*
 * Code-behind for the search bar. It focuses the search text box when the control loads, and it
 * turns a Down key press in that box into a DownArrowKey routed event that bubbles from this
 * control up through its ancestors.
 */
namespace ElriZa.Robin.AssignToMatter.SearchMatter
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    public partial class SearchMatterView : UserControl
    {
        public static readonly RoutedEvent DownArrowKeyEvent =
           EventManager.RegisterRoutedEvent("DownArrowKey", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SearchMatterView));

        public SearchMatterView()
        {
            InitializeComponent();
        }

        public event RoutedEventHandler DownArrowKey
        {
            add { AddHandler(DownArrowKeyEvent, value); }
            remove { RemoveHandler(DownArrowKeyEvent, value); }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            this.searchTextBox.Focus();
        }

        private void searchTextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // The key event is not marked handled, so the text box still receives the Down key
            // after the routed event is raised.
            if (e.Key == Key.Down)
            {
                RoutedEventArgs eventArg = new RoutedEventArgs(SearchMatterView.DownArrowKeyEvent);
                this.RaiseEvent(eventArg);
            }            
        }
    }
}
