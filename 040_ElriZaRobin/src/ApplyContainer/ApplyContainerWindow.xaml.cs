/*
 * Code-behind for a dialog that loads its own Prism module, copies its input onto the module's
 * context through AutoMapper, and closes when a CloseWindowEvent arrives. Clicking a column header
 * re-sorts the container list by that header's Tag. On load, the list is sorted by ContainerName
 * using the first column's header.
 */
using AutoMapper;
using ElriZa.Robin.Extensions;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using Prism.Modularity;
using System;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.ApplyContainer
{
    /// <summary>
    /// Interaction logic for ApplyContainerWindow.xaml
    /// </summary>
    public partial class ApplyContainerWindow : PrismBootstrappedWindow
    {
        public ApplyContainerWindow(ApplyContainerInput applyDocumentTypeInput) : base(typeof(ApplyContainerModule), applyDocumentTypeInput)
        {
            // Loading the module first is required because its RegisterTypes supplies the IContext
            // and IMapper resolved next. The mapping also runs before InitializeComponent builds
            // the view.
            moduleManager.LoadModule<ApplyContainerModule>();
            var currentContext = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;

            mapper.Map(applyDocumentTypeInput, currentContext);
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);

            InitializeComponent();
        }

        private void documentTypeHeader_Click(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader clickedHeader = (sender as GridViewColumnHeader);
            // The header's Tag names the property to sort by, so a header without a Tag fails here
            // on ToString.
            containersList.ItemsSource.ChangeSortOrder(clickedHeader.Tag.ToString(), clickedHeader);
        }
        private void WindowCloseEvent(bool status)
        {
            // DialogResult is the value that ShowDialog returns to whoever opened this window.
            this.DialogResult = status;
            this.Close();
        }

        private void applyContainerWindow_Loaded(object sender, RoutedEventArgs e)
        {
            containersList.ItemsSource.ChangeSortOrder("ContainerName",
                ((GridView)containersList.View).Columns[0].Header as GridViewColumnHeader);
        }
    }
}
