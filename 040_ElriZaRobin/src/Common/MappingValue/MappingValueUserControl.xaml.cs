/*
 * Code-behind for a control showing one LeapValue, held in SelectedMappingValue, with a ReadOnly
 * flag. Its button raises the bubbling EditMapping event, whose MappingValueEventArgs carry that
 * value to handlers on any ancestor.
 */
using System.Windows;
using System.Windows.Controls;

using ElriZa.Content.Models;

namespace ElriZa.Robin.Common.MappingValue
{
	/// <summary>
	/// Interaction logic for MappingValueUserControl.xaml
	/// </summary>
	public partial class MappingValueUserControl
	{
		// Using a DependencyProperty as the backing store for SelectedMappingValue.  This enables animation, styling, binding, etc...
		public static readonly DependencyProperty SelectedMappingValueProperty =
			DependencyProperty.Register("SelectedMappingValue", typeof(LeapValue), typeof(MappingValueUserControl));

		public MappingValueUserControl()
		{
			InitializeComponent();
		}

		public LeapValue SelectedMappingValue
		{
			get { return (LeapValue) GetValue(SelectedMappingValueProperty); }
			set { SetValue(SelectedMappingValueProperty, value); }
		}

		/// <summary>
		/// Registered with the plain RoutedEventHandler type, so handlers must cast the arguments
		/// to MappingValueEventArgs to read SelectedLeapValue.
		/// </summary>
		public static readonly RoutedEvent EditMappingEvent =
			EventManager.RegisterRoutedEvent("EditMapping", RoutingStrategy.Bubble,
			                                 typeof (RoutedEventHandler), typeof (MappingValueUserControl));

		public bool ReadOnly
		{
			get { return (bool)GetValue(ReadOnlyProperty); }
			set { SetValue(ReadOnlyProperty, value); }
		}

		public static readonly DependencyProperty ReadOnlyProperty =
			DependencyProperty.Register("ReadOnly", typeof(bool), typeof(MappingValueUserControl));

		public event RoutedEventHandler EditMapping
		{
			add { AddHandler(EditMappingEvent, value); }
			remove { RemoveHandler(EditMappingEvent, value); }
		}

		private void Button_Click(object sender, RoutedEventArgs e)
		{
			// The value is read at click time, so handlers get whatever SelectedMappingValue holds
			// at that moment, null included.
			RaiseEvent(new MappingValueEventArgs(EditMappingEvent){SelectedLeapValue = SelectedMappingValue});
		}
	}

    /// <summary>
    /// Event arguments that add the LeapValue that was current when EditMapping was raised.
    /// </summary>
    public class MappingValueEventArgs : RoutedEventArgs
    {
        public MappingValueEventArgs(RoutedEvent routedEvent) : base(routedEvent) { }

        public LeapValue SelectedLeapValue { get; set; }
    }
}
