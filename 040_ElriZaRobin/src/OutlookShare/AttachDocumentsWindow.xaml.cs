/*
 * Code-behind for the correspondence sharing window. It builds its own Prism container, copies the
 * input onto the context view model, and then handles interaction with the list. A click on a
 * column header toggles sorting on the list's default collection view and repeats it in every
 * child collection, with a single adorner marking the active header. The Item column is stretched
 * to fill the list when the window loads or resizes and when the Type column's width changes. A
 * CloseWindowEvent published through the event aggregator sets DialogResult and closes the window.
 */
using ElriZa.Robin.Extensions;
using ElriZa.Robin.Model;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using Prism.Modularity;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Input;
using System.ComponentModel;
using System.Windows.Data;
using ReactiveUI;
using AutoMapper; 
using ElriZa.Robin.OutlookShare;
using ElriZa.Robin.CustomTreeListView;
using ElriZa.Robin.Common.GridControl;

namespace ElriZa.Robin.OutlookShare
{
    /// <summary>
    /// Interaction logic for AttachDocumentsWindow.xaml
    /// </summary>
    public partial class AttachDocumentsWindow : PrismBootstrappedWindow
    {
        /// <summary>
        /// These hold the header that currently shows the sort arrow and the arrow itself. Both
        /// stay null until the first sort or list load, and the old adorner is removed before each
        /// new one is created.
        /// </summary>
        private GridViewColumnHeader listViewSortCol = null;
        private SortAdorner listViewSortAdorner = null;

        public AttachDocumentsWindow(AttachDocumentsInput attachDocumentsInput)
            : base(typeof(OutlookShareModule), attachDocumentsInput)
        {
            moduleManager.LoadModule<OutlookShareModule>();

            var contextViewModel = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;

            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            // Any publisher of CloseWindowEvent can now close this window with a chosen result.
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(CloseWindow);

            // The mapping runs before InitializeComponent, so the context already holds the input
            // values when the XAML is built. The DataContext cast that follows throws if the XAML
            // does not set an AttachDocumentsWindowViewModel.
            mapper.Map<AttachDocumentsInput, IContext>(attachDocumentsInput, contextViewModel);
            InitializeComponent();

            ((AttachDocumentsWindowViewModel)this.DataContext).PropertyChanged += handlePropertyChanged;
            ((INotifyPropertyChanged)gvcType).PropertyChanged += handleTypeColumnPropertyChanged;
        }
        private void CloseWindow(bool? result)
        {
            // WPF throws InvalidOperationException when DialogResult is set on a window that was
            // not opened with ShowDialog.
            this.DialogResult = result;
            this.Close();
        }
        private void GridViewColumnHeader_Click(object sender, RoutedEventArgs e)
        {
            var gridViewColumn = sender as GridViewColumnHeader;
            // The header's Tag gives the name of the property to sort by.
            ChangeSortOrder(correspondenceList.ItemsSource, gridViewColumn.Tag.ToString(), gridViewColumn);

            // Each recursive call builds a fresh adorner, so only the last one is added here.
            AdornerLayer.GetAdornerLayer(listViewSortCol).Add(listViewSortAdorner);
        }

        private void ChangeSortOrder(IEnumerable collection, string columnName, GridViewColumnHeader gridViewColumn)
        {
            CollectionView coll = CollectionViewSource.GetDefaultView(collection) as CollectionView;

            if (listViewSortCol != null) AdornerLayer.GetAdornerLayer(listViewSortCol).Remove(listViewSortAdorner);
            ListSortDirection newDir = ListSortDirection.Ascending;
            // An unsorted view starts in ascending order. Otherwise the new direction is the
            // opposite of the current first sort, whatever column that sort used. For example,
            // after Created ascending, a click on Staff sorts Staff descending.
            if (coll.SortDescriptions == null || coll.SortDescriptions?.Count == 0)
            {
                coll.SortDescriptions.Add(new SortDescription(columnName, newDir));
            }
            else
            {
                newDir = coll.SortDescriptions[0].Direction == ListSortDirection.Ascending ? ListSortDirection.Descending : ListSortDirection.Ascending;
                // Clearing the old descriptions leaves a single sort key, so sorts never stack
                // across columns.
                coll.SortDescriptions.Clear();
                coll.SortDescriptions.Add(new SortDescription(columnName, newDir));

            }
            listViewSortCol = gridViewColumn;
            listViewSortAdorner = new SortAdorner(listViewSortCol, newDir);

            // Each child collection has its own default view, so the same column is sorted at
            // every depth of the tree. Each level takes its direction from its own current sort.
            foreach (var documentNode in coll)
            {
                var node = documentNode as DocumentNodeModel;
                if (node?.DocumentNodes != null && node?.DocumentNodes.Count > 0)
                {
                    ChangeSortOrder(node.DocumentNodes, columnName, gridViewColumn);
                }
            }
        }
       
        /// <summary>
        /// Stores the window's screen position and size on the view model, with the double values
        /// rounded to integers.
        /// </summary>
        private void PrismBootstrappedWindow_Loaded(object sender, RoutedEventArgs e)
        {
            var model = (this.DataContext as AttachDocumentsWindowViewModel);
            if (model != null)
            {
                model.WindowPositionRectangle =
                    new System.Drawing.Rectangle(Convert.ToInt32(this.Left), Convert.ToInt32(this.Top), Convert.ToInt32(ActualWidth), Convert.ToInt32(ActualHeight));
               
                //align the Item column width according to window size
                MaximiseItemColumnWidth();
            }
        }


        /// <summary>
        /// Opens the ObvoLio address through the shell, so the system's default handler for it is
        /// used. A blank address does nothing.
        /// </summary>
        private void WhatIsObvolio_Click(object sender, RoutedEventArgs e)
        {
            var model = (this.DataContext as AttachDocumentsWindowViewModel);
            if (model != null && !string.IsNullOrWhiteSpace(model.ObvoLioWebsiteURL))
            {
                System.Diagnostics.Process.Start(model.ObvoLioWebsiteURL);
            }
        }

        /// <summary>
        /// When the view model replaces DocumentNodes, the arrow moves to the Item header and
        /// points descending. Only the adorner changes here; the view's sort descriptions are left
        /// as they are.
        /// </summary>
        private void handlePropertyChanged(object sender, PropertyChangedEventArgs args)
        {
            if (args.PropertyName == nameof(AttachDocumentsWindowViewModel.DocumentNodes))
            {
                //Reassign sort column after list is hydrated/re-hydrated
                if ((this.DataContext as AttachDocumentsWindowViewModel).DocumentNodes != null)
                {
                    if (listViewSortCol != null) AdornerLayer.GetAdornerLayer(listViewSortCol).Remove(listViewSortAdorner);
                    listViewSortCol = gvcItem.Header as GridViewColumnHeader;
                    listViewSortAdorner = new SortAdorner(listViewSortCol, ListSortDirection.Descending);
                    AdornerLayer.GetAdornerLayer(listViewSortCol).Add(listViewSortAdorner);
                }
            }
        }
        private void handleTypeColumnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {

            // Any change in the Type column's rendered width, including one caused by
            // AutoResizeColumn, refits the Item column.
            if (e.PropertyName == nameof(GridViewColumn.ActualWidth))
            {
                MaximiseItemColumnWidth();
            }
        }
       
        private void PrismBootstrappedWindow_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            MaximiseItemColumnWidth();
        }

        private async void OpenMenuItem_Click(object sender, RoutedEventArgs e)
        {
            var _viewModel = this.DataContext as AttachDocumentsWindowViewModel;
            MenuItem item = sender as MenuItem;
            // The info popup is closed before the command is awaited. Because this handler is
            // async void, an exception from the command surfaces on the dispatcher.
            infoPopup.IsOpen = false;
            await _viewModel.ExecuteOpenCommand(item.Tag as ElriZa.Robin.Model.DocumentNodeModel);
        }
        private async void PreviewMenuItem_Click(object sender, RoutedEventArgs e)
        {
            MenuItem item = sender as MenuItem;
            var model = this.DataContext as AttachDocumentsWindowViewModel;
            infoPopup.IsOpen = false;
            await model.ExecutePreviewCommand(item.Tag as ElriZa.Robin.Model.DocumentNodeModel);
        }

        /// <summary>
        /// Anchors the popup to the toggled button and binds it to the DocumentNodeModel held in
        /// that button's Tag.
        /// </summary>
        private void infoButton_Checked(object sender, RoutedEventArgs e)
        {
            var infoButton = sender as System.Windows.Controls.Primitives.ToggleButton;
            infoPopup.PlacementTarget = infoButton;
            infoPopup.DataContext = infoButton.Tag as DocumentNodeModel;
            infoPopup.IsOpen = true;
        }
     
        private void expandCollapseIcon_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
          
            // Walks up the visual tree from the clicked element to the nearest TreeListViewItem. A
            // click outside any item does nothing.
            TreeListViewItem treeViewItem = WpfExtensions.VisualUpwardSearch<TreeListViewItem>(e.OriginalSource as DependencyObject);
            if (treeViewItem != null)
            {
                var model = treeViewItem.DataContext as ElriZa.Robin.Model.DocumentNodeModel;
                // The model flag and the tree item are set together so they stay in step.
                model.IsNodeExpanded = !model.IsNodeExpanded;
                treeViewItem.IsExpanded = model.IsNodeExpanded;

                AutoResizeColumn(this.gvcType);
            }
        }

        private void expandCollapseIcon_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            AutoResizeColumn(this.gvcType);
        }

        private void TreeListViewItem_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Handling the preview event also stops the bubbling MouseDoubleClick from reaching
            // this item and its parents.
            e.Handled = true;
        }

        /// <summary>
        /// Passes the menu item's checked state to the view model's set-as-default command.
        /// </summary>
        private void setAsDefaultMenuItem_Click(object sender, RoutedEventArgs e)
        {
            (this.DataContext as AttachDocumentsWindowViewModel).ExecuteSetAsDefaultCommand(setAsDefaultMenuItem.IsChecked);
        }
        
        /// <summary>
        /// WPF refits a column to its content only when Width changes to NaN. A column already at
        /// NaN is therefore first pinned to its current width, and setting NaN again forces a new
        /// fit.
        /// </summary>
        private void AutoResizeColumn(GridViewColumn column)
        {
            if (double.IsNaN(column.Width))
            {
                column.Width = column.ActualWidth;
            }
            column.Width = double.NaN;
        }

        /// <summary>
        /// The Item column takes all space the other columns leave, less a vertical scrollbar. For
        /// example, 880 - 30 - 150 - 120 - 140 - 17 = 423. The result is held at zero on a very
        /// narrow window.
        /// </summary>
        private void MaximiseItemColumnWidth()
        {
            gvcItem.Width = Math.Max(0, correspondenceList.ActualWidth - gvcCheck.ActualWidth - gvcType.ActualWidth - gvcStaff.ActualWidth - gvcCreated.ActualWidth - SystemParameters.VerticalScrollBarWidth);
        }
    }
}
