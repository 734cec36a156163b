/*
 * Code-behind for a WPF control that passes selections from its question list, calculation list,
 * template tree, field paths and binding-source combo box to a MappingViewModel held as
 * DataContext, then announces the change. Each handler first writes the selected item into the
 * view model, then calls RaiseSelectedMappingChangeEvent. That method runs the view model's change
 * command and then raises a bubbling SelectedMappingChanged routed event, so parent elements see
 * the view model already updated. Every handler assumes DataContext is a MappingViewModel; any
 * other DataContext ends in a NullReferenceException.
 */
using ElriZa.Content.Models;
using ElriZa.Services.Contracts.Models;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.Common.Mapping
{
    /// <summary>
    /// Interaction logic for MappingUserControl.xaml
    /// </summary>
    public partial class MappingUserControl : UserControl
    {
        public MappingUserControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Registered as bubbling, so any ancestor element can handle it without a direct reference
        /// to this control.
        /// </summary>
        public static readonly RoutedEvent SelectedMappingChangedEvent = EventManager.RegisterRoutedEvent(
            "SelectedMappingChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(MappingUserControl));
        
        public event RoutedEventHandler SelectedMappingChanged
        {
            add { AddHandler(SelectedMappingChangedEvent, value); }
            remove { RemoveHandler(SelectedMappingChangedEvent, value); }
        }

        private void JSPathsUserControl_SelectedFieldChange(object sender, RoutedEventArgs e)
        {
            RaiseSelectedMappingChangeEvent();
        }

        /// <summary>
        /// A selected item that is not a LeapAsk, or no selection at all, turns into null through
        /// the as cast, and SelectedQuestion is then set to null.
        /// </summary>
        private void questionsList_Selected(object sender, RoutedEventArgs e)
        {
            (DataContext as MappingViewModel).SelectedQuestion = (sender as ListBox).SelectedItem as LeapAsk;
            RaiseSelectedMappingChangeEvent();
        }

        private void calculationsList_Selected(object sender, RoutedEventArgs e)
        {
            (DataContext as MappingViewModel).SelectedCalculation = (sender as ListBox).SelectedItem as LeapFunction;
            RaiseSelectedMappingChangeEvent();
        }

        private void wordAppTemplatesList_SelectedItemChanged(object sender,
            RoutedPropertyChangedEventArgs<object> e)
        {
            (DataContext as MappingViewModel).SelectedWordAppTemplate = (sender as TreeView).SelectedItem as WordAppTemplate;
            RaiseSelectedMappingChangeEvent();
        }

        /// <summary>
        /// The view model's command runs before the routed event is raised, so
        /// SelectedMappingChanged handlers read the state that the command left behind.
        /// </summary>
        private void RaiseSelectedMappingChangeEvent()
        {
            (DataContext as MappingViewModel).SelectedMappingChangedCommand.Execute();
            RoutedEventArgs eventArgs = new RoutedEventArgs(SelectedMappingChangedEvent);
            RaiseEvent(eventArgs);
        }

        /// <summary>
        /// The binding-source change goes through its own command before the general mapping-change
        /// path runs.
        /// </summary>
        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            (DataContext as MappingViewModel).BindingSourceChangedCommand.Execute();
            RaiseSelectedMappingChangeEvent();
        }
    }
}
