using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    /// <summary>
    /// Interaction logic for ExpressionUserControl.xaml
    /// </summary>
    public partial class ExpressionUserControl : UserControl
    {
        public ExpressionUserControl()
        {
            InitializeComponent();
        }

        // Create a custom routed event by first registering a RoutedEventID
        // This event uses the bubbling routing strategy
        public static readonly RoutedEvent AddExpressionEvent = EventManager.RegisterRoutedEvent(
            "AddExpression", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ExpressionUserControl));

        /// <summary>
        /// Bubbles up to the list so the parent view model can insert a row after this one.
        /// </summary>
        public event RoutedEventHandler AddExpression
        {
            add { AddHandler(AddExpressionEvent, value); }
            remove { RemoveHandler(AddExpressionEvent, value); }
        }

        private void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            var dataContext = DataContext as ExpressionUserControlViewModel;
            // The row's view model is sent as the event source so the handler can find the row's
            // position.
            var newEventArgs = new RoutedEventArgs(AddExpressionEvent, dataContext);
            RaiseEvent(newEventArgs);
        }

        // Create a custom routed event by first registering a RoutedEventID
        // This event uses the bubbling routing strategy
        public static readonly RoutedEvent DeleteExpressionEvent = EventManager.RegisterRoutedEvent(
            "DeleteExpression", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ExpressionUserControl));

        /// <summary>
        /// Bubbles up so the parent removes this row, asking first when the row is complete.
        /// </summary>
        public event RoutedEventHandler DeleteExpression
        {
            add { AddHandler(DeleteExpressionEvent, value); }
            remove { RemoveHandler(DeleteExpressionEvent, value); }
        }

        private void btnDelete_Click(object sender, RoutedEventArgs e)
        {
            var dataContext = DataContext as ExpressionUserControlViewModel;
            var newEventArgs = new RoutedEventArgs(DeleteExpressionEvent, dataContext);
            RaiseEvent(newEventArgs);
        }
    }
}
