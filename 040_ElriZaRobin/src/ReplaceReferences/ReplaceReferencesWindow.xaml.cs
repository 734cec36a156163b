/*
 * Code-behind for the replace-references window. The constructor loads the module and resolves the
 * context, mapper and event aggregator from the bootstrapper's container. It then subscribes to
 * the close and data-loaded events and copies the input into the context before building the XAML.
 * Once loaded, the window asks its view model to initialise data. The data-loaded event and the
 * header clicks then sort both reference lists by TableName.
 */
using AutoMapper;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Extensions;
using ElriZa.Robin.PrismCommon;
using Newtonsoft.Json.Linq;
using Prism;
using Prism.Events;
using Prism.Ioc;
using Prism.Mvvm;
using Prism.Regions;
using ElriZa.Services.DI;
using System;
using System.Windows;
using System.Windows.Controls;
using ElriZa.Robin.Common.CustomMessageBox;
using Prism.Services.Dialogs;
using ElriZa.Content;
using Prism.Modularity;

namespace ElriZa.Robin.ReplaceReferences
{
    /// <summary>
    /// Interaction logic for ReplaceReferencesWindow.xaml
    /// </summary>
    public partial class ReplaceReferencesWindow : PrismBootstrappedWindow
    {
        public ReplaceReferencesWindow(ReplaceReferencesInput replaceReferencesInput) : base(typeof(ReplaceReferencesModule), replaceReferencesInput)
        {
            // Loading the module first runs its registrations, which lets the IContext and IMapper
            // resolves below succeed.
            moduleManager.LoadModule<ReplaceReferencesModule>();
            IContext context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            IMapper mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            IEventAggregator eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);
            eventAggregator.GetEvent<DataLoadedEvent>().Subscribe(DataLoadedEvent);
            // The input's matching properties are copied into the resolved context before
            // InitializeComponent, so the context already holds them when the XAML and its
            // bindings are created.
            mapper.Map(replaceReferencesInput, context);
            InitializeComponent();
        }

        /// <summary>
        /// Handler for CloseWindowEvent: the published flag becomes the DialogResult seen by the
        /// caller of ShowDialog, and then the window closes.
        /// </summary>
        private void WindowCloseEvent(bool status)
        {
            this.DialogResult = status;
            this.Close();
        }

        /// <summary>
        /// Handler for DataLoadedEvent: it takes the header of each list's first column and applies
        /// the TableName sort to that list with that header, once the data has arrived.
        /// </summary>
        private void DataLoadedEvent()
        {
            GridViewColumnHeader oldRefsListViewHeader = (oldRefsListView.View as GridView).Columns[0].Header as GridViewColumnHeader;
            GridViewColumnHeader newRefsListViewHeader = (newRefsListView.View as GridView).Columns[0].Header as GridViewColumnHeader;
            oldRefsListView.ItemsSource.ChangeSortOrder("TableName", oldRefsListViewHeader);
            newRefsListView.ItemsSource.ChangeSortOrder("TableName", newRefsListViewHeader);
        }

        /// <summary>
        /// Clicking a header re-applies the TableName sort through the same extension, passing in
        /// the clicked header.
        /// </summary>
        private void oldRefColumnHeader_Click(object sender, RoutedEventArgs e)
        {
            oldRefsListView.ItemsSource.ChangeSortOrder("TableName", sender as GridViewColumnHeader);
        }

        private void newRefColumnHeader_Click(object sender, RoutedEventArgs e)
        {
            newRefsListView.ItemsSource.ChangeSortOrder("TableName", sender as GridViewColumnHeader);
        }
        /// <summary>
        /// Declared async void because it is a WPF event handler. Data loading runs only when the
        /// DataContext is a ReplaceReferencesWindowViewModel; otherwise nothing happens.
        /// </summary>
        private async void replaceReferencesWindow_Loaded(object sender, RoutedEventArgs e)
        {
            ReplaceReferencesWindowViewModel viewmodel = this.DataContext as ReplaceReferencesWindowViewModel;
            if (viewmodel != null)
            {
                await viewmodel.InitData();
            }
        }
    }
}
