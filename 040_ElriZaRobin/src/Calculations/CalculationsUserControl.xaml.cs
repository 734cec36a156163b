/*
 * User control for a document's calculations, built on its own Prism bootstrapper. Its constructor
 * loads CalculationsModule, then maps the input onto the container's singleton context before
 * building the view. When the view model asks to find more in the document, the control searches
 * and, if more than one result comes back, raises the bubbling MoreSearchResult routed event so
 * ancestor elements can show the results.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin.ContentControlSearch;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using Prism.Modularity;
using AutoMapper;
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;

namespace ElriZa.Robin.Calculations
{
    /// <summary>
    /// Interaction logic for CalculationsUserControl.xaml
    /// </summary>
    public partial class CalculationsUserControl : PrismBootstrappedUserControl
    { 
        /// <summary>
        /// Bubbles, so any ancestor element can handle it without holding a reference to this
        /// control.
        /// </summary>
        public static readonly RoutedEvent MoreSearchResultEvent = EventManager.RegisterRoutedEvent("MoreSearchResult", RoutingStrategy.Bubble, typeof(MoreSearchResultEventHandler), typeof(CalculationsUserControl));
        public event MoreSearchResultEventHandler MoreSearchResult
        {
            add { AddHandler(MoreSearchResultEvent, value); }
            remove { RemoveHandler(MoreSearchResultEvent, value); }
        }

        public CalculationsUserControl(CalculationsUserControlInput calculationsUserControlInput) : base(typeof(CalculationsModule))
        {
            moduleManager.LoadModule<CalculationsModule>();
            // The module must be loaded first so IContext and IMapper are registered when they are
            // resolved here.
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            // Copies the input onto the singleton context before InitializeComponent, so the
            // context is filled before the view is built.
            mapper.Map(calculationsUserControlInput, context);
            InitializeComponent();            
        }

        /// <summary>
        /// Must be called after DataContext is a CalculationsUserControlViewModel. Calling it twice
        /// subscribes the handler twice.
        /// </summary>
        public void SetFindMoreInDocumentEvent()
        {
            var calcUserControlDataContext = DataContext as CalculationsUserControlViewModel;
            calcUserControlDataContext.FindMoreInDocumentEvent += HandleFindMoreInDocumentEvent;
        }

        private void HandleFindMoreInDocumentEvent(object sender, EventArgs e)
        {
            var args = e as FindInDocumentEventArgs;
            var calcUserControlDataContext = DataContext as CalculationsUserControlViewModel;
            var findInDocumentResult = calcUserControlDataContext.FindInDocument(args.Mapping);
            // Zero or one result raises nothing. Two or more raise MoreSearchResult tagged as a
            // calculator field mapping.
            if(findInDocumentResult.SearchResults.Count > 1)
            {
                var eventArgs = new MoreSearchResultEventArgs(MoreSearchResultEvent, findInDocumentResult, args.FieldName, MappingType.CALCULATORFIELDMAPPING);
                RaiseEvent(eventArgs);
            }
        }

        private void pasteMenu_Click(object sender, RoutedEventArgs e)
        {
            (DataContext as CalculationsUserControlViewModel)?.FunctionsListUserControlDataContext.PasteCommand.Execute();
        }

        /// <summary>
        /// Refreshes the paste menu's visibility on right-button down, before the context menu
        /// opens. This does nothing if DataContext is another type.
        /// </summary>
        private void Grid_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            (DataContext as CalculationsUserControlViewModel)?.FunctionsListUserControlDataContext.SetPasteMenuVisibility();
        }
    }
}
