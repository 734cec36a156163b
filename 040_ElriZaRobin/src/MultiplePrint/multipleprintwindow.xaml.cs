/*
 * Hosts the multiple-print dialog. The constructor loads the module, subscribes to the close
 * event, copies the caller's input onto the shared context and then builds the XAML. On load, and
 * on each header click, the file-type list is sorted by Name through the ChangeSortOrder
 * extension.
 */
using ElriZa.Robin.Extensions;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts.Models;
using Prism.Events;
using Prism.Ioc;
using Prism.Modularity;
using System;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.MultiplePrint
{
    /// <summary>
    /// Interaction logic for MultiplePrintWindow.xaml
    /// </summary>
    public partial class MultiplePrintWindow : PrismBootstrappedWindow
    {
        #region Constructors
        public MultiplePrintWindow(MultiplePrintInput multiplePrintInput)
             : base(typeof(MultiplePrintModule), multiplePrintInput)
        {
            moduleManager.LoadModule<MultiplePrintModule>();
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(AutoMapper.IMapper)) as AutoMapper.IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);
           
            mapper.Map(multiplePrintInput, context);
            InitializeComponent();
        }
        #endregion Constructors

        #region Private Methods

        /// <summary>
        /// DialogResult needs a window opened with ShowDialog; the view model publishes true after
        /// a valid OK and false on cancel.
        /// </summary>
        private void WindowCloseEvent(bool status)
        {
            this.DialogResult = status;
            Close();
        }

        #endregion
        #region Events
         private void fileTypesColumnHeader_Click(object sender, RoutedEventArgs e)
        {
            var header = sender as GridViewColumnHeader;
            fileTypesListView.ItemsSource.ChangeSortOrder("Name", header);
        }

        private void PrismBootstrappedWindow_Loaded(object sender, RoutedEventArgs e)
        {
            // Expects the list view to use a GridView whose first column header is a
            // GridViewColumnHeader; that header is passed along so the first Name sort is tied to
            // the first column.
            GridViewColumnHeader header = (fileTypesListView.View as GridView).Columns[0].Header as GridViewColumnHeader;
            fileTypesListView.ItemsSource.ChangeSortOrder("Name", header);
        }

        #endregion Events
    }
}
