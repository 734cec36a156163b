/*
 * Hosts the bookmark-fields view. On construction it loads the module, resolves the shared
 * IContext and a mapper, copies the caller's input into that context, and then builds the XAML.
 * Its handlers forward double-clicks and selection changes to view-model commands. They allow
 * find-in-document only when a table and a field of type "Field" are selected, and they show or
 * hide that menu item as the context menu opens.
 */
using ElriZa.Robin.Common.JSPaths;
using ElriZa.Robin.PrismCommon;
using System.Windows;
using System.Windows.Controls;
using AutoMapper;
using ElriZa.Robin.Common.MatterFields;
using Prism.Modularity;

namespace ElriZa.Robin.BookmarkFields
{
    /// <summary>
    /// Interaction logic for BookmarkFieldsUserControl.xaml
    /// </summary>
    public partial class BookmarkFieldsUserControl : PrismBootstrappedUserControl
	{
        private const string ITEMTYPE_FIELD = "Field";
        public BookmarkFieldsUserControl(BookmarkFieldsUserControlInput fieldsUserControlInput) : base(typeof(BookmarkFieldsModule))
        {
            moduleManager.LoadModule<BookmarkFieldsModule>();
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            // The input is mapped onto the existing context rather than a new object, and before
            // InitializeComponent, so the values are in place when the view is built.
            mapper.Map<BookmarkFieldsUserControlInput, IContext>(fieldsUserControlInput, context);
            InitializeComponent();
            // A ContextMenu held in resources sits outside the visual tree and does not inherit
            // DataContext, so the control's DataContext is copied over after InitializeComponent.
            ContextMenu cm = FindResource("cmBookmarkFields") as ContextMenu;
            cm.DataContext = DataContext;
        }

        void JSPathsUserControl_FieldDoubleClick(object sender, RoutedEventArgs e)
        {
            (DataContext as BookmarkFieldsUserControlViewModel).InsertFieldCommand.Execute("default");
        }

        void JSPathsUserControl_FieldRightClick(object sender, MouseRightClickRoutedEventArgs e)
        {
            
        }

        void JSPathsUserControl_SelectedFieldChange(object sender, RoutedEventArgs e)
        {
            (DataContext as BookmarkFieldsUserControlViewModel).SelectedFieldChangedCommand.Execute();
        }

        private void FindInDocument_Click(object sender, RoutedEventArgs e)
        {
            if (DataContext is BookmarkFieldsUserControlViewModel vm)
                if (vm.JSPathsUserControlDataContext?.SelectedTable != null)
                    if (vm.JSPathsUserControlDataContext?.SelectedField != null)
                        if (vm.JSPathsUserControlDataContext?.SelectedField.ItemType == ITEMTYPE_FIELD)
                            vm.FindInDocumentCommand.Execute();
        }

        private void JSPathsUserControl_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            if (DataContext is BookmarkFieldsUserControlViewModel vm)
            {
                // Only a right-click on an element bound to a FieldModel changes the flag; any
                // other target leaves its previous value.
                if (((FrameworkElement)e.OriginalSource).DataContext is FieldModel fieldModel)
                    vm.ShowFindInDocument = (fieldModel.ItemType == ITEMTYPE_FIELD);
            }
        }
    }
}
