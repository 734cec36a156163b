/*
 * Hosts the field properties view. The constructor loads the module, copies the input into the
 * resolved context, subscribes to the close event, and only then loads the XAML, so anything
 * created while the view loads sees the filled context. The close event sets the dialog result and
 * closes the window. Text boxes wired to NumericOnly_PreviewTextInput drop typed text that has no
 * digit.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using System;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;

namespace ElriZa.Robin.FieldProperties
{
    /// <summary>
    /// Interaction logic for FieldPropertiesWindow.xaml
    /// </summary>
    public partial class FieldPropertiesWindow : PrismBootstrappedWindow
    {
        public FieldPropertiesWindow(FieldPropertiesInput fieldPropertiesInput) : base(typeof(FieldPropertiesModule), fieldPropertiesInput)
        {
            moduleManager.LoadModule(nameof(FieldPropertiesModule));
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);
            mapper.Map(fieldPropertiesInput, context);
            InitializeComponent();
        }

        /// <summary>
        /// Setting DialogResult needs the window to have been shown with ShowDialog.
        /// </summary>
        private void WindowCloseEvent(bool status)
        {
            DialogResult = status;
            Close();
        }

        private void NumericOnly_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            Regex regex = new Regex("[0-9]");
            // Text is blocked unless it contains a digit, so typing 'a' is dropped while '7' goes
            // through.
            e.Handled = !regex.IsMatch(e.Text);
        }
    }
}
