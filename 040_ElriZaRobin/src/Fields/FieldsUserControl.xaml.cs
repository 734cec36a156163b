/*
 * Hosts the fields picker inside a Prism-bootstrapped user control. The constructor loads
 * FieldsModule first, then copies the caller's input into the container's IContext through the
 * registered mapper. Only after that does it build the XAML. Field double-clicks, right-clicks and
 * selection changes from the JSPaths child control become commands on FieldsUserControlViewModel.
 * When "find in document" returns several hits, the control raises a bubbling routed event that
 * carries them to an outer handler.
 */
using System.Windows;
using System.Windows.Controls;

using Newtonsoft.Json.Linq;

using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Robin.Common.JSPaths;
using ElriZa.Robin.FormatFields;
using ElriZa.Robin.Common;
using ElriZa.Robin.Common.MatterFields;
using ElriZa.Robin.ContentControlSearch;

using Prism.Events;

using Prism.Unity;
using Prism.Commands;

using ElriZa.Content.Contracts.Models;

using AutoMapper;



using ElriZa.Services.ContentControls;
using ElriZa.Robin.Common.Localisation;

namespace ElriZa.Robin.Fields
{
    public partial class FieldsUserControl : PrismBootstrappedUserControl
    {
        /// <summary>
        /// Bubbling lets any ancestor element handle the event without a direct reference to this
        /// control.
        /// </summary>
        public static readonly RoutedEvent MoreSearchResultEvent = EventManager.RegisterRoutedEvent("MoreSearchResult",
            RoutingStrategy.Bubble,
            typeof(MoreSearchResultEventHandler),
            typeof(FieldsUserControl));
        public event MoreSearchResultEventHandler MoreSearchResult
        {
            add { AddHandler(MoreSearchResultEvent, value); }
            remove { RemoveHandler(MoreSearchResultEvent, value); }
        }
        /// <summary>
        /// The module has to be loaded first, because IContext and IMapper only exist after its
        /// RegisterTypes has run.
        /// </summary>
        public FieldsUserControl(FieldsUserControlInput fieldsUserControlInput) : base(typeof(FieldsModule))
        {
            moduleManager.LoadModule(nameof(FieldsModule));

            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            // Mapping into the existing resolved instance fills the context before
            // InitializeComponent. Anything that reads it while the XAML loads already sees the
            // input's values.
            mapper.Map(fieldsUserControlInput, context);

            // A ContextMenu defined as a resource sits outside the visual tree and does not
            // inherit DataContext, so it is assigned by hand.
            InitializeComponent();
            (FindResource("cmInsertFields") as ContextMenu).DataContext = DataContext;
        }

        /// <summary>
        /// A double-click inserts the field through the same command as the context menu, passing
        /// the "default" parameter.
        /// </summary>
        private void JSPathsUserControl_FieldDoubleClick(object sender, RoutedEventArgs e)
        {
            (DataContext as FieldsUserControlViewModel).InsertFieldCommand.Execute("default");
        }
        private void JSPathsUserControl_FieldRightClick(object sender, MouseRightClickRoutedEventArgs e)
        {
            (DataContext as FieldsUserControlViewModel).SetContextMenuVisibilityCommand.Execute();
        }
        private void JSPathsUserControl_SelectedFieldChange(object sender, RoutedEventArgs e)
        {
            (DataContext as FieldsUserControlViewModel).SelectedFieldChangedCommand.Execute();
        }

        private void findInDocumentMenu_Click(object sender, RoutedEventArgs e)
        {
            var dataContext = DataContext as FieldsUserControlViewModel;
            var result = dataContext.FindInDocument();
            // With zero or one hit nothing is raised. Two or more hits send the results, the
            // selected field's name and the ContentControl mapping type to listeners.
            if (result.SearchResults.Count > 1)
            {
                var selectedField = dataContext.JSPathsUserControlDataContext.SelectedField;
                var evntArgs = new MoreSearchResultEventArgs(MoreSearchResultEvent, result, selectedField.Name, MappingType.ContentControl);
                RaiseEvent(evntArgs);
            }
        }

        /// <summary>
        /// Forwards the table class name to the view model unchanged.
        /// </summary>
        public void SetSelectTable(string tableClassName)
        {
            (DataContext as FieldsUserControlViewModel).SetSelectedTable(tableClassName);
        }
    }
}
