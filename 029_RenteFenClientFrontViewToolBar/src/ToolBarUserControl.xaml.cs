/*
 * Provides a WPF toolbar whose DocumentUpload and DocumentStatistics toggle buttons behave as a
 * mutually exclusive pair, while Settings toggles on its own. Check-state changes of the pair and
 * clicks on Settings are re-raised as bubbling routed events, so an ancestor element can react.
 * The host can also set the Settings state directly.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace RenteFen.Client.FrontView.ToolBar
{
    public partial class ToolBarUserControl : UserControl
    {
        /// <summary>
        /// Bubbling lets any ancestor of the toolbar subscribe with AddHandler, not only code
        /// holding this control.
        /// </summary>
        public static readonly RoutedEvent ToggleButtonCheckedChangedEvent = EventManager.RegisterRoutedEvent(
            "ToggleButtonCheckedChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ToolBarUserControl));

        public static readonly RoutedEvent ToggleButtonClickEvent = EventManager.RegisterRoutedEvent(
            "ToggleButtonClick", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ToolBarUserControl));

        public event RoutedEventHandler ToggleButtonCheckedChanged
        {
            add
            {
                AddHandler(ToggleButtonCheckedChangedEvent, value);
            }
            remove
            {
                RemoveHandler(ToggleButtonCheckedChangedEvent, value);
            }
        }

        public event RoutedEventHandler ToggleButtonClick
        {
            add
            {
                AddHandler(ToggleButtonClickEvent, value);
            }
            remove
            {
                RemoveHandler(ToggleButtonClickEvent, value);
            }
        }

        public ToolBarUserControl()
        {
            InitializeComponent();
        }

        public void SetSettingsIsChecked(bool isChecked)
        {
            Settings.IsChecked = isChecked;
        }

        private void ToggleButton_CheckedChanged(object sender, RoutedEventArgs e)
        {
            // Settings changes are ignored here, so Settings neither disables itself nor clears
            // the other buttons.
            if (Settings == sender)
            {
                return;
            }

            var activeToggleButton = (ToggleButton) sender;
            var isChecked = activeToggleButton.IsChecked.GetValueOrDefault(false);
            // A checked button is disabled so the user cannot uncheck it by clicking it again. It
            // becomes enabled once it is unchecked.
            activeToggleButton.IsEnabled = !isChecked;

            // This is raised on both checking and unchecking, before the other buttons are
            // cleared.
            RaiseEvent(new RoutedEventArgs(ToggleButtonCheckedChangedEvent, sender));

            if (!isChecked)
            {
                return;
            }

            var toggleButtons = new List<ToggleButton>
            {
                DocumentUpload,
                DocumentStatistics
            };

            // For example, checking DocumentStatistics sets DocumentUpload to unchecked.
            foreach (var toggleButton in toggleButtons.Where(toggleButton => toggleButton != sender))
            {
                toggleButton.IsChecked = false;
            }
        }

        private void ToggleButton_Click(object sender, RoutedEventArgs e)
        {
            // Only Settings clicks are forwarded. Clicks on the other buttons surface through the
            // checked-change event instead.
            if (sender == Settings)
            {
                RaiseEvent(new RoutedEventArgs(ToggleButtonClickEvent, sender));
            }
        }

        private void ToolBarUserControl_OnLoaded(object sender, RoutedEventArgs e)
        {
            // DocumentUpload is the starting selection.
            DocumentUpload.IsChecked = true;
        }
    }
}
