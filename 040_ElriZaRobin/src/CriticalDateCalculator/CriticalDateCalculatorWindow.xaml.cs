/*
 * Hosts the critical date calculator window. The constructor loads the module, copies the input
 * onto the shared context and subscribes to the close event, and only then builds the UI. After
 * load, a change to the interval, direction, critical date or offset makes the view model
 * recalculate. The offset box rejects non-digit text.
 */
using ElriZa.Robin.PrismCommon;
using System;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using AutoMapper;
using Xceed.Wpf.Toolkit;
using ElriZa.Content.Contracts;
using Prism.Events;
using Prism.Modularity;

namespace ElriZa.Robin.CriticalDateCalculator
{
    /// <summary>
    /// Interaction logic for CriticalDateCalculatorWindow.xaml
    /// </summary>
    public partial class CriticalDateCalculatorWindow : PrismBootstrappedWindow
    {
        public CriticalDateCalculatorWindow(
            CriticalDateCalculatorInput criticalDateInput) : base(typeof(CriticalDateCalculatorModule),criticalDateInput)
        {
            // The module must load first, because its registrations supply the IContext and
            // IMapper resolved below.
            moduleManager.LoadModule<CriticalDateCalculatorModule>();

            IContext _context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            IMapper _mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            IEventAggregator _eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            _eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);

            // Copies the input onto the resolved context before InitializeComponent builds the
            // view.
            _mapper.Map(criticalDateInput, _context);

            InitializeComponent();

        }

        /// <summary>
        /// Handlers attach only after load, so values set while the XAML initializes trigger no
        /// recalculation.
        /// </summary>
        private void CriticalDateCalculatorWindow_Loaded(object sender, RoutedEventArgs e)
        {
            dateIntervals.SelectionChanged += dateIntervals_SelectionChanged;
            dateDirections.SelectionChanged += dateDirections_SelectionChanged;
            criticalDates.SelectionChanged += criticalDates_SelectionChanged;
            offset.ValueChanged += offset_ValueChanged;
        }

        /// <summary>
        /// Runs when a CloseWindowEvent is published, and the flag it carries becomes the dialog
        /// result.
        /// </summary>
        private void WindowCloseEvent(bool status)
        {
            DialogResult = status;
            this.Close();
        }

        private void offset_ValueChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            ReCalculateDate();
        }

        private void dateIntervals_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ReCalculateDate();
        }

        private void dateDirections_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ReCalculateDate();
        }

        private void criticalDates_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ReCalculateDate();
        }

        /// <summary>
        /// All four change handlers funnel here, and the calculation itself is left to the view
        /// model bound as DataContext.
        /// </summary>
        private void ReCalculateDate()
        {
            (this.DataContext as CriticalDateCalculatorWindowViewModel).PerformCalculation();
        }

        private static readonly Regex _regex = new Regex("^\\d+$");
        private void offset_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Marks the input handled unless it is all digits, so '7' reaches the offset box while
            // '-' or '.' is dropped.
            if (!_regex.IsMatch(e.Text))
            {
                e.Handled = true;
            }
        }
    }
}
