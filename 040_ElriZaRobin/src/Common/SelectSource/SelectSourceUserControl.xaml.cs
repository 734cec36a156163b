/*
 * A control that shows a LeapValue source and lets the user ask to edit it. Its button raises the
 * bubbling EditSource routed event, carrying the current SelectedSource in a SourceEventArgs.
 * Ancestors handle the edit request itself. ReadOnly and the localised button label are exposed
 * for the control's XAML and for callers to use.
 */
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Localisation;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common.SelectSource
{
    /// <summary>
    /// Interaction logic for SelectSourceUserControl.xaml
    /// </summary>
    public partial class SelectSourceUserControl : UserControl
    {
        public static readonly DependencyProperty SelectedSourceProperty =
            DependencyProperty.Register("SelectedSource", typeof(LeapValue), typeof(SelectSourceUserControl));

        /// <summary>
        /// The routed event is registered as "EditSource", but the CLR event that attaches handlers
        /// to it is named EditMapping.
        /// </summary>
        public static readonly RoutedEvent EditSourceEvent = EventManager.RegisterRoutedEvent("EditSource", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SelectSourceUserControl));

        public event RoutedEventHandler EditMapping
        {
            add { AddHandler(EditSourceEvent, value); }
            remove { RemoveHandler(EditSourceEvent, value); }
        }

        /// <summary>
        /// No default is given, so ReadOnly starts as false.
        /// </summary>
        public static readonly DependencyProperty ReadOnlyProperty =
            DependencyProperty.Register("ReadOnly", typeof(bool), typeof(SelectSourceUserControl));

        public SelectSourceUserControl()
        {
            InitializeComponent();
        }

        public LeapValue SelectedSource
        {
            get { return (LeapValue)GetValue(SelectedSourceProperty); }
            set { SetValue(SelectedSourceProperty, value); }
        }

        public bool ReadOnly
        {
            get { return (bool)GetValue(ReadOnlyProperty); }
            set { SetValue(ReadOnlyProperty, value); }
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Sends whatever SelectedSource holds at click time, which can be null if none has
            // been set.
            RaiseEvent(new SourceEventArgs(EditSourceEvent)
            {
                SelectedLeapValue = this.SelectedSource
            });
        }

        /// <summary>
        /// Looks up the resource on every read, with no caching and no change notification.
        /// </summary>
        public string SelectSourceResource
        {
            get
            {
                return LocalisationUtils
                    .GetResource("selectSourceUserControl_SelectSourceButton_Label");
            }
        }
    }

    /// <summary>
    /// Carries the LeapValue that was selected when the edit button was clicked, so handlers do not
    /// have to read it back from the control.
    /// </summary>
    public class SourceEventArgs : RoutedEventArgs
    {
        public SourceEventArgs(RoutedEvent routedEvent) : base(routedEvent) { }
        public LeapValue SelectedLeapValue { get; set; }
    }
}
