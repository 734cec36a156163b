/*
 * Hosts the fields panel: on construction it loads the fields module, copies the caller's input
 * into the container's context, and then builds the view. Its event handlers and SetSelectTable
 * pass user actions on to the view model held in DataContext.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Microsoft.Win32;
using System.Windows;
using System.Windows.Controls;
using Prism.Modularity;
using Prism.Ioc;

namespace ElriZa.Robin.ExcelFields
{
    /// <summary>
    /// Interaction logic for ExcelFieldsUserControl.xaml
    /// </summary>
    public partial class ExcelFieldsUserControl : PrismBootstrappedUserControl
    {
        public ExcelFieldsUserControl(ExcelFieldsUserControlInput fieldsUserControlInput) : base(typeof(ExcelFieldsModule))
        {
            // The module has to be loaded first, because the context and mapper resolved below are
            // registered by it.
            moduleManager.LoadModule<ExcelFieldsModule>();

            var context = bootstrapper.Container.Resolve<IContext>();

            var automapper = bootstrapper.Container.Resolve<IMapper>();

            // The view model's constructor reads the context in Init, so the context is filled
            // here, before InitializeComponent builds the view.
            automapper.Map(fieldsUserControlInput, context);

            InitializeComponent();
        }

        /// <summary>
        /// Handlers cast DataContext to the fields view model, so they need that view model to be
        /// set; the "field" argument is not read by the insert handler.
        /// </summary>
        private void JSPathsUserControl_FieldDoubleClick(object sender, RoutedEventArgs e)
        {
            (DataContext as ExcelFieldsUserControlViewModel).InsertFieldCommand.Execute("field");
        }
        private void JSPathsUserControl_SelectedFieldChange(object sender, RoutedEventArgs e)
        {
            (DataContext as ExcelFieldsUserControlViewModel).SelectedFieldChangedCommand.Execute();
        }

        /// <summary>
        /// Forwards the table class name to the view model, which passes it to the JSPaths view
        /// model that owns the selection.
        /// </summary>
        public void SetSelectTable(string tableClassName)
        {
            (DataContext as ExcelFieldsUserControlViewModel).SetSelectedTable(tableClassName);
        }
    }
}
