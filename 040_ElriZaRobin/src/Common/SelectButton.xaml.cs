/*
 * A split button: the main button raises SelectButtonClick with PrimaryItem's Value. The drop-down
 * button toggles a popup holding a ListBox of ItemsSource entries. Picking an entry raises the
 * same bubbling event with that entry's Value and closes the popup. Ancestors handle both paths
 * through SelectButtonClickEventArgs.SelectedValue, with no separate event for the list.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common
{
    /// <summary>
    /// Interaction logic for SelectButton.xaml
    /// </summary>
    public partial class SelectButton : UserControl
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register("ItemsSource", typeof(List<TextValueItem>), typeof(SelectButton));

        public static readonly DependencyProperty PrimaryItemProperty =
            DependencyProperty.Register("PrimaryItem", typeof(TextValueItem), typeof(SelectButton));


        /// <summary>
        /// The event bubbles, so handlers on any ancestor element receive the clicks from this
        /// control.
        /// </summary>
        public static readonly RoutedEvent SelectButtonClickEvent = EventManager.RegisterRoutedEvent("SelectButtonClick", RoutingStrategy.Bubble, typeof(SelectButtonClickEventHandler), typeof(SelectButton));

        /// <summary>
        /// Exposes the routed event as a CLR event so that XAML and code can attach handlers with
        /// += or as an attribute.
        /// </summary>
        public event RoutedEventHandler SelectButtonClick
        {
            add { AddHandler(SelectButtonClickEvent, value); }
            remove { RemoveHandler(SelectButtonClickEvent, value); }
        }


        public SelectButton()
        {
            InitializeComponent();
        }

        public List<TextValueItem> ItemsSource
        {
            get { return (List<TextValueItem>)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        public TextValueItem PrimaryItem
        {
            get { return (TextValueItem)GetValue(PrimaryItemProperty); }
            set { SetValue(PrimaryItemProperty, value); }
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (SelectButtonClickEvent != null)
            {
                // Value is already a string, so ToString returns the same text.
                RaiseEvent(new SelectButtonClickEventArgs(SelectButtonClickEvent)
                {
                    SelectedValue = PrimaryItem.Value.ToString()
                });
            }

        }

        private void ListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The cast to TextValueItem relies on SelectedValue returning the whole item, which is
            // the case when no SelectedValuePath is set.
            if (SelectButtonClickEvent != null && ListBox.SelectedValue != null)
            {
                RaiseEvent(new SelectButtonClickEventArgs(SelectButtonClickEvent)
                {
                    SelectedValue = ((TextValueItem)ListBox.SelectedValue).Value
                });
                // Clearing the selection lets the same entry fire SelectionChanged again next
                // time. The reset itself fires SelectionChanged with a null SelectedValue, and the
                // null check skips raising the event for it.
                ListBox.SelectedIndex = -1;
            }

            popup.IsOpen = false;
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Keeps the main button as wide as the grid's first column after each resize.
            Button.Width = this.SplitGrid.ColumnDefinitions[0].ActualWidth;
        }

        private void btnDropDown_Click(object sender, RoutedEventArgs e)
        {
            popup.IsOpen = !popup.IsOpen;
        }

    }

}

namespace ElriZa.Robin.Common
{
    public class TextValueItem
    {
        public string Text { get; set; }
        public string Value { get; set; }
    }

    public class SelectButtonClickEventArgs : RoutedEventArgs
    {
        public string SelectedValue { get; set; }

        public SelectButtonClickEventArgs(RoutedEvent routedEvent) : base(routedEvent) { }
    }
}
