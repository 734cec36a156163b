/*
 * Hosts the table field properties dialog. The constructor loads the module, resolves the context,
 * mapper and aggregator, subscribes to the close event, copies the input into the context, then
 * loads the XAML. The close event sets the dialog result and closes the window, and the two text
 * boxes accept only digit input.
 */
using System;
using System.ComponentModel;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using AutoMapper;
using Prism.Events;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using System.Windows.Resources;
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.TableFieldProperties
{
    /// <summary>
    /// Interaction logic for TableFieldPropertiesWindow.xaml
    /// </summary>
    public partial class TableFieldPropertiesWindow : PrismBootstrappedWindow
    {
        public TableFieldPropertiesWindow(TableFieldPropertiesInput tablePropertiesInput)
            : base(typeof(TableFieldPropertiesModule), tablePropertiesInput)
        {
            moduleManager.LoadModule<TableFieldPropertiesModule>();
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);
            mapper.Map(tablePropertiesInput, context);
            InitializeComponent();
        }

        private void WindowCloseEvent(bool status)
        {
            // The window must be shown with ShowDialog, since setting DialogResult on a modeless
            // window throws.
            DialogResult = status;
            Close();
        }

        private void txtNumRows_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
          // The match is unanchored, so text passes when it contains any digit: "7" passes and "x"
          // is blocked.
          var inpRegex  = new Regex("[0-9]");
          e.Handled = !inpRegex.IsMatch(e.Text);
        }

        private void txtStartRowNumber_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
          var inpRegex = new Regex("[0-9]");
          e.Handled = !inpRegex.IsMatch(e.Text);
        }
    }
}
