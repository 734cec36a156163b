/*
 * Code-behind for a tree of fields and their properties that lets the user add, rename, delete,
 * insert and locate properties. Fields are FieldInfoTreeNode parents and properties are
 * FieldPropertyTreeNode children. The control raises bubbling routed events carrying
 * FieldsInfoRoutedEventArgs so a host can react. Renaming runs in order: StartEditingProperty
 * switches a node to edit mode and saves its name. Key presses then validate or set cancelEdit,
 * and TextBox_LostFocus commits or reverts the name and clears the flag.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.CustomTreeListView;
using ElriZa.Robin.Utility;
using ElriZa.Services.Extensions;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;

namespace ElriZa.Robin.Common.FieldInfoList
{
    public partial class FieldInfoListUserControl : UserControl
    {
        /// <summary>
        /// Bindable inputs: the tree's root collection, the property node being edited and a
        /// read-only flag. This code writes SelectedFieldProperty only when an edit starts.
        /// </summary>
        public static readonly DependencyProperty DataSourceProperty = DependencyProperty.Register(
            "DataSource",
            typeof(ObservableCollection<FieldInfoTreeNode>),
            typeof(FieldInfoListUserControl));

        public static readonly DependencyProperty SelectedFieldPropertyProperty = DependencyProperty.Register(
            "SelectedFieldProperty",
            typeof(FieldPropertyTreeNode),
            typeof(FieldInfoListUserControl));

        public static readonly DependencyProperty ReadOnlyProperty = DependencyProperty.Register(
            "ReadOnly", 
            typeof(bool), 
            typeof(FieldInfoListUserControl));

        /// <summary>
        /// All five events bubble, so handlers on any ancestor receive them. Each is raised with
        /// FieldsInfoRoutedEventArgs holding either the selected field or the selected property.
        /// </summary>
        public static readonly RoutedEvent OnFieldPropertyChangedEvent = EventManager.RegisterRoutedEvent(
            "OnFieldPropertyChanged",
            RoutingStrategy.Bubble,
            typeof(RoutedEventHandler),
            typeof(FieldInfoListUserControl));

        public static readonly RoutedEvent OnFieldDoubleClickEvent = EventManager.RegisterRoutedEvent(
            "OnFieldDoubleClick",
            RoutingStrategy.Bubble,
            typeof(RoutedEventHandler),
            typeof(FieldInfoListUserControl));

        public static readonly RoutedEvent OnSelectionChangedEvent = EventManager.RegisterRoutedEvent(
            "OnSelectionChanged",
            RoutingStrategy.Bubble,
            typeof(RoutedEventHandler),
            typeof(FieldInfoListUserControl));

        public static readonly RoutedEvent AutoPopulateFieldPropertyEvent = EventManager.RegisterRoutedEvent(
            "AutoPopulateFieldProperty",
            RoutingStrategy.Bubble,
            typeof(RoutedEventHandler),
            typeof(FieldInfoListUserControl));

        public static readonly RoutedEvent OnFindInDocumentClickEvent = EventManager.RegisterRoutedEvent(
            "OnFindInDocumentClick",
            RoutingStrategy.Bubble,
            typeof(RoutedEventHandler),
            typeof(FieldInfoListUserControl));

        public event RoutedEventHandler OnFieldPropertyChanged { add { AddHandler(OnFieldPropertyChangedEvent, value); } remove { RemoveHandler(OnFieldPropertyChangedEvent, value); } }
        public event RoutedEventHandler OnFieldDoubleClick { add { AddHandler(OnFieldDoubleClickEvent, value); } remove { RemoveHandler(OnFieldDoubleClickEvent, value); } }
        public event RoutedEventHandler OnSelectionChanged { add { AddHandler(OnSelectionChangedEvent, value); } remove { RemoveHandler(OnSelectionChangedEvent, value); } }
        public event RoutedEventHandler AutoPopulateFieldProperty { add { AddHandler(AutoPopulateFieldPropertyEvent, value); } remove { RemoveHandler(AutoPopulateFieldPropertyEvent, value); } }
        public event RoutedEventHandler OnFindInDocumentClick { add { AddHandler(OnFindInDocumentClickEvent, value); } remove { RemoveHandler(OnFindInDocumentClickEvent, value); } }

        private readonly ILogger _logger;

        /// <summary>
        /// Set when Escape ends an edit and read by TextBox_LostFocus to choose CancelEdit over
        /// EndEdit. It is reset there and in StartEditingProperty so one cancel cannot carry into
        /// the next edit.
        /// </summary>
        private bool cancelEdit;

        public FieldInfoListUserControl()
        {
            InitializeComponent();
            _logger = LoggerFactory.Create<FieldInfoListUserControl>();
        }

        public ObservableCollection<FieldInfoTreeNode> DataSource
        {
            get => (ObservableCollection<FieldInfoTreeNode>)GetValue(DataSourceProperty);
            set => SetValue(DataSourceProperty, value);
        }

        public FieldPropertyTreeNode SelectedFieldProperty
        {
            get => (FieldPropertyTreeNode)GetValue(SelectedFieldPropertyProperty);
            set => SetValue(SelectedFieldPropertyProperty, value);
        }

        public bool ReadOnly
        {
            get => (bool)GetValue(ReadOnlyProperty);
            set => SetValue(ReadOnlyProperty, value);
        }

        /// <summary>
        /// Context menu labels, looked up from localised resources on every read.
        /// </summary>
        public string AddPropertyResource => LocalisationUtils.GetResource("fieldInfoListUserControl_TreeContextMenu_AddProperty_Label");
        public string AutoDetectPropertiesResource => LocalisationUtils.GetResource("fieldInfoListUserControl_TreeContextMenu_AutoDetectProperties_Label");
        public string InsertAsRepeatingFieldResource => LocalisationUtils.GetResource("fieldInfoListUserControl_PropertyContextMenu_InsertAsRepeatingField_Label");
        public string RenameResource => LocalisationUtils.GetResource("fieldInfoListUserControl_PropertyContextMenu_Rename_Label");
        public string DeleteResource => LocalisationUtils.GetResource("fieldInfoListUserControl_PropertyContextMenu_Delete_Label");
        public string FindInDocumentResource => LocalisationUtils.GetResource("fieldInfoListUserControl_PropertyContextMenu_FindInDocument_Label");

        /// <summary>
        /// Enter, Tab and Escape end editing of a property name; other keys reach the text box
        /// unchanged. Escape only records the cancel and leaves restoring the name to LostFocus.
        /// </summary>
        private void TextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            var tb = sender as TextBox;
            if (tb == null) 
                return;

            var item = tb.DataContext as FieldPropertyTreeNode;
            if (item == null) 
                return;

            if (e.Key == Key.Enter || e.Key == Key.Tab || e.Key == Key.Escape)
            {
                cancelEdit = e.Key == Key.Escape;
		        if (cancelEdit)
		        {
		            item.Mode = "readonly";
		            return;
		        }

		        // Validating here keeps an invalid name in edit mode. Marking the key handled
		        // stops Enter or Tab from going further, and the error is shown. The rename itself
		        // is committed later by EndEdit in LostFocus.
		        try
		        {
		            item.ValidatePropertyName();
		            item.Mode = "readonly";
		        }
		        catch (Exception ex)
		        {
		            e.Handled = true;
                    _logger.Error(ex);
                    ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP");
                }
            }
        }

        private void TextBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Make sure that you can not move to edit mode by doubleclicking the text field
            // Stop MouseDoubleClick from bubbling up to the parent event handler
            e.Handled = true;    
        }

        private void TextBox_Loaded(object sender, RoutedEventArgs e)
        {
            (sender as TextBox)?.SelectAll();
        }

        /// <summary>
        /// After Escape the old name is restored. Otherwise EndEdit validates and updates the
        /// parent's source properties, and the change event is raised only when EndEdit reports a
        /// real rename. A property just added with an empty name has no old name, so EndEdit
        /// returns false and no second event follows.
        /// </summary>
        private void TextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (sender is TextBox tb && tb.DataContext is FieldPropertyTreeNode item)
            {
                if (cancelEdit)
                {
                    item.CancelEdit();
                }
                else
                {
                    if (item.EndEdit())
                        RaisePropertyChangedEvent(item);
                }

                cancelEdit = false;
                item.Mode = "readonly";
            }
        }

        /// <summary>
        /// The new property is announced before the user names it, then opened for editing with an
        /// empty name. ValidatePropertyName rejects that name if Enter or Tab is pressed without
        /// typing.
        /// </summary>
        private void AddFieldPropertyMenu_Click(object sender, RoutedEventArgs e)
        {
            if (sender is MenuItem { DataContext: FieldInfoTreeNode item })
            {
                var newProperty = item.AddNewProperty("");
                RaisePropertyChangedEvent(newProperty);
                StartEditingProperty(newProperty);
            }
        }

        /// <summary>
        /// Detecting properties is left entirely to handlers of AutoPopulateFieldProperty.
        /// </summary>
        private void AutoFieldPropertyMenu_Click(object sender, RoutedEventArgs e)
        {
            if (sender is MenuItem { DataContext: FieldInfoTreeNode item })
            {
                var evnt = new FieldsInfoRoutedEventArgs(AutoPopulateFieldPropertyEvent) { SelectedFieldInfo = item };
                RaiseEvent(evnt);
            }
        }

        /// <summary>
        /// Raises the same event as double-clicking a property, so hosts handle both alike; ignored
        /// while the node is being renamed.
        /// </summary>
        private void InsertFieldPropertyMenu_Click(object sender, RoutedEventArgs e)
        {
            if (sender is MenuItem { DataContext: FieldPropertyTreeNode item } && item.Mode != "edit")
            {
                var evnt = new FieldsInfoRoutedEventArgs(OnFieldDoubleClickEvent) { SelectedFieldProperty = item };
                RaiseEvent(evnt);
            }
        }

        private void RenameFieldPropertyMenu_Click(object sender, RoutedEventArgs e)
        {
            if (sender is MenuItem { DataContext: FieldPropertyTreeNode item })
            {
                StartEditingProperty(item);
            }
        }

        /// <summary>
        /// The confirmation box is built for any sender but shown only for a property node. On Yes
        /// the node is removed through its parent and passed in the change event. Choosing No, or a
        /// null result, leaves the tree unchanged.
        /// </summary>
        private void DeleteFieldPropertyMenu_Click(object sender, RoutedEventArgs e)
        {
            var inputCustomMessageBox = new CustomMessageBoxInput()
            {
                WindowTitle = "LEAP",
                Message = LocalisationUtils.GetResource("customMessageBox_DeletePropertyConfirmation_Message"),
                Button = CustomMessageBoxButton.YesNo,
                Icon = System.Windows.MessageBoxImage.Warning,
            };

            if (sender is MenuItem { DataContext: FieldPropertyTreeNode item })
            {
                var custom = CustomMessageBoxWindow.ShowCustomMessageBox(inputCustomMessageBox);
                if(custom?.Result == CustomMessageBoxResult.Yes)
                {
                    item.Parent.DeleteProperty(item);
                    RaisePropertyChangedEvent(item);
                } 
            }
        }

        /// <summary>
        /// A click anywhere on the tree puts the edited property back in read-only mode. It only
        /// changes Mode and calls neither EndEdit nor CancelEdit.
        /// </summary>
        private void TreeView_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (sender is TreeView && SelectedFieldProperty != null && SelectedFieldProperty.Mode == "edit")
            {
                SelectedFieldProperty.Mode = "readonly";
            }
        }

        /// <summary>
        /// Only selections of field nodes are reported; selecting a property node raises nothing
        /// here.
        /// </summary>
        private void fieldsInfoTreeListView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            if (e.NewValue is FieldInfoTreeNode item)
            {
                var evnt = new FieldsInfoRoutedEventArgs(OnSelectionChangedEvent) { SelectedFieldInfo = item };
                RaiseEvent(evnt);
            }
        }

        /// <summary>
        /// Double-clicks on a property node are forwarded unless it is being renamed.
        /// </summary>
        private void TreeViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (sender is TreeViewItem { DataContext: FieldPropertyTreeNode item } && item.Mode != "edit")
            {
                var evnt = new FieldsInfoRoutedEventArgs(OnFieldDoubleClickEvent) { SelectedFieldProperty = item };
                RaiseEvent(evnt);
            }
        }

        /// <summary>
        /// Sets a vertical offset of 6. The horizontal offset comes from ContextMenuHelper using
        /// the cursor position, the menu width, the tree width and a fixed 19.
        /// </summary>
        private void TreeViewItem_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            if(sender is TreeViewItem { ContextMenu: ContextMenu contextMenu })
            {
                contextMenu.VerticalOffset = 6;
                contextMenu.HorizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(e.CursorLeft, contextMenu.ActualWidth, fieldsInfoTreeListView.ActualWidth, 19);
            }
        }

        private void FindInDocumentPropertyMenu_Click(object sender, RoutedEventArgs e)
        {
            if (sender is MenuItem { DataContext: FieldPropertyTreeNode item } && item.Mode != "edit")
            {
                var evnt = new FieldsInfoRoutedEventArgs(OnFindInDocumentClickEvent) { SelectedFieldProperty = item };
                RaiseEvent(evnt);
            }
        }

        /// <summary>
        /// SelectedFieldProperty is set first so TreeView_MouseDown can find the edited node, and
        /// the cancel flag is cleared. BeginEdit saves the current name for a later revert or
        /// comparison.
        /// </summary>
        private void StartEditingProperty(FieldPropertyTreeNode fieldPropertyNode)
        {
            SelectedFieldProperty = fieldPropertyNode;
            fieldPropertyNode.Mode = "edit";
            cancelEdit = false;
            fieldPropertyNode.BeginEdit();
        }

        /// <summary>
        /// Used alike for added, deleted and committed renamed properties; listeners receive the
        /// affected node.
        /// </summary>
        private void RaisePropertyChangedEvent(FieldPropertyTreeNode fieldPropertyNode)
        {
            var evnt = new FieldsInfoRoutedEventArgs(OnFieldPropertyChangedEvent) { SelectedFieldProperty = fieldPropertyNode };
            RaiseEvent(evnt);
        }
    }
}
