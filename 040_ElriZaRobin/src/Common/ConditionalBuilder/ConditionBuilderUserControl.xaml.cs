/*
 * Hosts one condition builder and lets a parent remove it: the delete button raises a bubbling
 * DeleteConditionBuilder routed event that ancestors can handle. ShowDescription is a bindable
 * flag that defaults to false.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    /// <summary>
    /// Interaction logic for ConditionBuilderUserControl.xaml
    /// </summary>
    public partial class ConditionBuilderUserControl : UserControl
    {
        public static readonly RoutedEvent DeleteConditionBuilderEvent = EventManager.RegisterRoutedEvent("DeleteConditionBuilder",
                RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ConditionBuilderUserControl));

        public event RoutedEventHandler DeleteConditionBuilder
        {
            add { AddHandler(DeleteConditionBuilderEvent, value); }
            remove { RemoveHandler(DeleteConditionBuilderEvent, value); }
        }

        public static readonly DependencyProperty ShowDescriptionProperty = DependencyProperty.Register(
            nameof(ShowDescription),
            typeof(bool),
            typeof(ConditionBuilderUserControl));


        public bool ShowDescription
        {
            get => (bool)GetValue(ShowDescriptionProperty);
            set => SetValue(ShowDescriptionProperty, value);
        }

        public ConditionBuilderUserControl()
        {
            InitializeComponent();
        }

        void btnDeleteIfThenStatement_Click(object sender, RoutedEventArgs e)
        {
            var viewModel = (DataContext as ConditionBuilderUserControlViewModel);
            // The view model is passed as the event source, so a handler can tell which builder to
            // delete. If DataContext is not that view model type, null is passed instead.
            RoutedEventArgs routedEventArgs = new RoutedEventArgs(DeleteConditionBuilderEvent, viewModel);
            RaiseEvent(routedEventArgs);
        }
    }
}
