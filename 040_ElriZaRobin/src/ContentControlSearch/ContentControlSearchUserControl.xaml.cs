/*
 * Code-behind of the search panel. The constructor loads the search module, resolves the shared
 * context and a mapper from the container, and copies the input onto that context before
 * InitializeComponent runs. List events and LoadSearchResultManually pass their work to the view
 * model held in the DataContext.
 */
using AutoMapper;
using ElriZa.Content.Contracts.Models;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services;
using ElriZa.Services.ContentControls;
using Prism;
using System.Windows.Controls;
using System.Windows.Input;

namespace ElriZa.Robin.ContentControlSearch
{
    public partial class ContentControlSearchUserControl : PrismBootstrappedUserControl
    {
        public ContentControlSearchUserControl(ContentControlSearchUserControlInput contentControlSearchUserControlInput) : base(typeof(ContentControlSearchModule))
        {
            moduleManager.LoadModule(nameof(ContentControlSearchModule));
            IContext context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            IMapper mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            // Map writes onto the existing context instance. IContext is registered as a
            // singleton, so later resolutions from this container return this filled instance with
            // the current document.
            mapper.Map(contentControlSearchUserControlInput, context);

            InitializeComponent();
        }

        private void listSearchResults_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ListBox listBox = sender as ListBox;
            if (listBox.SelectedItems.Count > 0)
            {
                ContentControlSearchUserControlViewModel viewModel = listBox.DataContext as ContentControlSearchUserControlViewModel;
                viewModel.ExecuteSelectContentControlCommand();
            }
        }

        /// <summary>
        /// Clicking an item that is already selected raises no SelectionChanged, so this preview
        /// handler runs the select command again for it.
        /// </summary>
        private void ListBoxItem_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            ListBoxItem listBoxItem = sender as ListBoxItem;
            if (listBoxItem.IsSelected)
            {
                ContentControlSearchUserControlViewModel viewModel = DataContext as ContentControlSearchUserControlViewModel;
                viewModel.ExecuteSelectContentControlCommand();
            }
        }

        public void LoadSearchResultManually(FindInDocumentResult findInDocumentResult, string fieldName, MappingType mappingType)
        {
            ContentControlSearchUserControlViewModel viewModel = DataContext as ContentControlSearchUserControlViewModel;
            viewModel.LoadSearchResultManually(findInDocumentResult, fieldName, mappingType);
        }
    }
}
